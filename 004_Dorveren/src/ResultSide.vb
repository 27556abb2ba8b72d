' Presents one side of a comparison result for display and export by reading the owning IResult
' together with the raw value and formula flag given at construction. Subclasses supply only ID,
' and every property uses that side ID to query the result's references, status and map item.
' Address, text, field name, row key, data type and update flags are all derived on demand from
' the result type. Nothing is cached, so each property reflects the result's current state.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<Serializable()> <ComVisible(False)>
Public MustInherit Class ResultSide
    ''' <summary>
    ''' The owning result; the properties branch on its concrete type (ResultDiff, ResultMiss,
    ''' ResultName).
    ''' </summary>
    Private ReadOnly res As IResult
    Private _IsFormula As Boolean
    Private _Value As Object
    ''' <summary>
    ''' fml holds the raw side content: cell text or value, a lookup index for format differences,
    ''' or an integer error code.
    ''' </summary>
    Protected Sub New(res As IResult, fml As Object, isFormula As Boolean)
        Me.res = res
        Me._Value = fml
        Me._IsFormula = isFormula
    End Sub
    Friend ReadOnly Property IsFormula() As Boolean
        Get
            Return _IsFormula
        End Get
    End Property
    Friend ReadOnly Property Value() As Object
        Get
            Return _Value
        End Get
    End Property
    Public MustOverride ReadOnly Property ID() As SideID
    ''' <summary>
    ''' Name results show an address only on the src side, where they return the short name of item
    ''' 1 when the result's own ID is tgt and of item 0 otherwise; the other side gets an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property Adr() As String
        Get
            If Not TypeOf res Is ResultName Then
                Return res.Refs.A1(ID, Abs:=True, full:=False)
            ElseIf ID = SideID.src Then
                With CType(res, ResultName)
                    Return .Item(CType(If(.ID = SideID.tgt, 1, 0), SideID)).NameShort
                End With
            Else
                Return String.Empty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same as Adr, except non-name results ask for the full reference form.
    ''' </summary>
    Friend ReadOnly Property AdrFull() As String
        Get
            If Not TypeOf res Is ResultName Then
                Return res.Refs.A1(ID, Abs:=True, full:=True)
            ElseIf ID = SideID.src Then
                With CType(res, ResultName)
                    Return .Item(CType(If(.ID = SideID.tgt, 1, 0), SideID)).NameShort
                End With
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property Val() As String
        Get
            ' For format differences Value is an index, resolved in the group table on the src
            ' side and in the value table on the other side; other difference types not listed
            ' fall through to CStr(Value).
            If TypeOf res Is ResultDiff Then
                Select Case res.Type
                    Case ResultType.DifferentFormat
                        If ID = SideID.src Then
                            Return Results.FormatGrpsLookup(CInt(Value))
                        Else
                            Return Results.FormatValsLookup(CInt(Value))
                        End If

                    Case ResultType.DifferentComment
                        If Value Is Nothing Then
                            Return "-"
                        Else
                            Return CStr(Value)
                        End If

                    Case ResultType.DifferentContent, ResultType.DifferentValue
                        Return GetDisplay()
                End Select
                Return CStr(Value)
            End If
            If TypeOf res Is ResultMiss Then
                ' A missing item shows text only on its own side or on a side already updated.
                ' Database pairs show the value; otherwise the result is a label plus the map
                ' item's length on that side, such as the row label followed by ":5".
                If res.ID = ID OrElse res.Status.IsUpdated(ID) Then
                    With res.Refs
                        If .mapItm.lst.pair.IsDB Then
                            Return CStr(Value)
                        Else
                            Return String.Format("{0}:{1}", If(TypeOf .mapItm Is Linkers.ColMapItem, My.Resources.obj_Cols, My.Resources.obj_Rows), .mapItm.Len(ID))
                        End If
                    End With
                Else
                    Return String.Empty
                End If
            End If
            If TypeOf res Is ResultName Then Return CStr(Value)

            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property Fld() As String
        Get
            With res.Refs
                If .mapItm.lst.pair.IsDB AndAlso Not TypeOf .mapItm Is Linkers.RowMapItem Then
                    ' Negative side IDs are clamped to 0 so they index the first field list.
                    Dim s As Integer = Math.Max(CInt(ID), 0)
                    Dim i As Integer = .mapItm.col.pos(s)
                    ' Integer.MaxValue from pos marks no position on this side, so no field name
                    ' exists. Otherwise the position is shifted by colPos - 2: pos 3 with colPos 2
                    ' gives index 3. Out-of-range indexes return Nothing.
                    If i < Integer.MaxValue Then
                        i += .colPos - 2
                        With .mapItm.lst.pair.Results.DBFlds(CType(s, SideID))
                            If i >= 0 AndAlso i <= .Count - 1 Then
                                Return .Item(i).Key
                            End If
                        End With
                    End If
                End If
            End With
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Key() As String
        Get
            With res.Refs
                If .mapItm.lst.pair.IsDB AndAlso Not TypeOf .mapItm Is Linkers.ColMapItem Then
                    Dim s As Integer = Math.Max(CInt(ID), 0)
                    ' Mirrors Fld for rows: the row position is shifted by rowPos - 2 and
                    ' bounds-checked against the key list.
                    Dim i As Integer = .mapItm.row.pos(s)
                    If i < Integer.MaxValue Then
                        i += .rowPos - 2
                        With .mapItm.lst.pair.Results.DBKeys(CType(s, SideID))
                            If i >= 0 AndAlso i <= .Count - 1 Then
                                Return .Item(i).Key.Replace(vbTab, "|")   'Must replace Tabs as XML corrupt with Tabs in XML proper
                            End If
                        End With
                    End If
                End If
            End With
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Deleted and updated split the same updated status by whether the map item has zero length on
    ''' this side.
    ''' </summary>
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return res.Status.IsUpdated(ID) AndAlso res.Refs.mapItm.Len(ID) = 0
        End Get
    End Property
    Public ReadOnly Property IsUpdated() As Boolean
        Get
            Return res.Status.IsUpdated(ID) AndAlso res.Refs.mapItm.Len(ID) <> 0
        End Get
    End Property
    Public ReadOnly Property IsUpdateError() As Boolean
        Get
            Return res.Status.IsUpdateError(ID)
        End Get
    End Property
    Public ReadOnly Property DataType() As DataType
        Get
            Select Case res.Type
                Case ResultType.DifferentContent
                    ' Select Case True takes the first true case, so the formula flag wins over
                    ' the value's runtime type. Unmatched types, such as an integer error code,
                    ' fall to Null below.
                    Select Case True
                        Case IsFormula : Return Dorveren.DataType.Formula
                        Case Value Is Nothing : Return Dorveren.DataType.Null
                        Case TypeOf Value Is String : Return Dorveren.DataType.Text
                        Case TypeOf Value Is Double, TypeOf Value Is Decimal : Return Dorveren.DataType.Number
                        Case TypeOf Value Is Date : Return Dorveren.DataType.Date
                        Case TypeOf Value Is Boolean : Return Dorveren.DataType.Boolean
                    End Select
                Case ResultType.DifferentValue
                    Select Case True
                        Case Value Is Nothing : Return Dorveren.DataType.Null
                        Case TypeOf Value Is String : Return Dorveren.DataType.Text
                        Case TypeOf Value Is Double, TypeOf Value Is Decimal : Return Dorveren.DataType.Number
                        Case TypeOf Value Is Date : Return Dorveren.DataType.Date
                        Case TypeOf Value Is Boolean : Return Dorveren.DataType.Boolean
                    End Select
            End Select
            Return Dorveren.DataType.Null
        End Get
    End Property
    Private Function GetDisplay() As String
        Select Case True
            Case Value Is Nothing : Return My.Resources.obj_Empty
            ' In a formula an integer value is an error code and is shown by its Excel error name.
            Case IsFormula : If TypeOf Value Is Integer Then Return ExcelErrorName(CType(CInt(Value), XLVBError)) Else Return CStr(Value)
            Case TypeOf Value Is String
                Dim s As String = CStr(Value)
                If s.Length = 0 Then
                    Return My.Resources.obj_Empty
                ElseIf s.Trim(sySPACE, syNBSPACE).Length = 0 Then
                    Return My.Resources.obj_Space
                Else
                    ' A trailing space becomes a non-breaking space so it stays visible, and line
                    ' feeds are shown as arrows. Length is known to be non-zero here, so Chars(0)
                    ' is in range.
                    If s.Chars(s.Length - 1) = " "c Then s = s.Substring(0, s.Length - 1) & syNBSPACE
                    If s.Contains(vbLf) Then s = s.Replace(vbLf, "↵")
                    ' Text that could be mistaken for a formula, number or date gets an "@:"
                    ' prefix. For example, the text "=A1" displays as "@:=A1".
                    If CStr(s.Chars(0)) = "=" OrElse NumberDate.IsNumber(s) OrElse NumberDate.IsDate(s) Then Return "@:" & s
                    Return s
                End If

            Case TypeOf Value Is Date
                With CDate(Value)
                    ' A midnight time means a pure date, so only the short date is shown.
                    If .TimeOfDay = TimeSpan.Zero Then
                        Return .ToShortDateString
                    Else
                        Return CStr(CDate(Value))
                    End If
                End With

            Case TypeOf Value Is Integer : Return ExcelErrorName(CType(CInt(Value), XLVBError))
            Case Else : Return CStr(Value)
        End Select
    End Function
End Class
