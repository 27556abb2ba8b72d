' Wraps one workbook path for a bindable list. The constructor derives, once, the comparison keys
' and display texts from the path, using ExcelOneDrive helpers when OneDrive is present. Equality
' and hashing rest only on Key, compared without case, so set operations treat two items with the
' same key as one. Grp and Idx are the only mutable state, and they raise change notifications so
' a bound view can follow regrouping or reordering.
Namespace Wpf
  Friend Class WorkbookListItem
    Inherits ObservableBase

#Region " Properties "
    Private Const DisplayLength As Integer = 64
    ''' <summary>
    ''' Read once when the class is first used, so every item built afterwards follows the same
    ''' OneDrive choice.
    ''' </summary>
    Private Shared HasOneDrive As Boolean = ExcelOneDrive.HasOneDrive

    ''' <summary>
    ''' Stored as Integer and cast to WorkbookListGroup on read.
    ''' </summary>
    Private _grp As Integer
    Private _idx As Integer

    Private _FullName As String ' path to workbook or template as given to function below
    Public ReadOnly Property FullName As String
      Get
        Return _FullName
      End Get
    End Property

    Private _FileName As String ' leave untouched
    Public ReadOnly Property FileName As String
      Get
        Return _FileName
      End Get
    End Property

    Private _FldrDisplay As String ' short path to folder, with deep user profile shortened if Personal folders with OneDrive
    Public ReadOnly Property FldrDisplay As String
      Get
        Return _FldrDisplay
      End Get
    End Property

    Private _FileDisplay As String ' prettified file name if template, else same as FileName
    Public ReadOnly Property FileDisplay As String
      Get
        Return _FileDisplay
      End Get
    End Property

    Private _Key As String ' to allow reconstruction into location-independent list
    Public ReadOnly Property Key As String
      Get
        Return _Key
      End Get
    End Property

    Private _KeyStripped As String
    Public ReadOnly Property KeyStripped As String
      Get
        Return _KeyStripped
      End Get
    End Property

    Public Property Grp As WorkbookListGroup
      Get
        Return CType(_grp, WorkbookListGroup)
      End Get
      Set(ByVal e As WorkbookListGroup)
        If (_grp <> e) Then
          _grp = e
          Me.OnPropertyChanged("Grp")
          ' GrpName is computed from Grp, so a bound view must also be told that it changed.
          Me.OnPropertyChanged("GrpName")
        End If
      End Set
    End Property

    Public Property Idx As Integer
      Get
        Return _idx
      End Get
      Set(ByVal e As Integer)
        If (_idx <> e) Then
          _idx = e
          Me.OnPropertyChanged("Idx")
        End If
      End Set
    End Property

    Public ReadOnly Property GrpName As String
      Get
        Return Dorveren.Converters.ResourceEnumConverterBase.ConvertToString(Me.Grp, True)
      End Get
    End Property

#End Region

#Region " New "

    Public Sub New(grp As WorkbookListGroup, idx As Integer, path As String)
      _grp = grp
      _idx = idx
      _FullName = PathSystemCase(path)
      _FileName = System.IO.Path.GetFileName(FullName) ' works
      Try
        ' A bare name with no folder part, such as an unsaved workbook, gets an empty folder
        ' display and a key built from the name alone.
        If FullName = FileName Then ' e.g. Type of Personal, Recent
          _Key = If(HasOneDrive, ExcelOneDrive.SweepLocalToCloud(FileName), FileName)
          _KeyStripped = Key
          _FldrDisplay = ""
          _FileDisplay = If(HasOneDrive, ExcelOneDrive.SweepCloudToLocal(Key), FileName)
        Else
          ' Key and KeyStripped differ only in the flag passed to GetOneDriveKeyPath; without
          ' OneDrive both are the full path.
          _Key = If(HasOneDrive, ExcelOneDrive.GetOneDriveKeyPath(FullName, True), FullName)
          _KeyStripped = If(HasOneDrive, ExcelOneDrive.GetOneDriveKeyPath(FullName, False), FullName)
          _FldrDisplay = PathCompact(If(HasOneDrive, ExcelOneDrive.SweepCloudToLocal(System.IO.Path.GetDirectoryName(Key)),
                                       ShortenUserProfile(System.IO.Path.GetDirectoryName(FullName))), DisplayLength)
          _FileDisplay = If(HasOneDrive, ExcelOneDrive.SweepCloudToLocal(System.IO.Path.GetFileName(Key)), FileName)
        End If
      Catch ex As Exception
        ' check Key, KeyStripped, FileDisplay, FldrDisplay in Finally
      Finally
        ' Any of these four fields still Nothing after an exception gets a fallback. Key falls
        ' back to the raw path, KeyStripped to Key, and the folder display to the uncompacted
        ' path.
        If (Key Is Nothing) Then
          _Key = path
        End If
        If (KeyStripped Is Nothing) Then
          _KeyStripped = Key
        End If
        If (FileDisplay Is Nothing) Then
          _FileDisplay = FileName
        End If
        If (FldrDisplay Is Nothing) Then
          _FldrDisplay = path
        End If
      End Try
    End Sub

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
      ' Kept consistent with GetHashCode, which hashes the upper-invariant Key, because Except and
      ' Join in the manager depend on both.
      Return (obj.[GetType]() Is Me.[GetType]() AndAlso
          (DirectCast(obj, WorkbookListItem).Key.Equals(Key, StringComparison.OrdinalIgnoreCase))) ' for composit key
    End Function

    Public Overrides Function GetHashCode() As Integer
      Return Key.ToUpperInvariant.GetHashCode ' for composit key
    End Function

    Public Overrides Function ToString() As String
      ' Pads the group name left-aligned to eight characters before the file name.
      Return String.Format("{0,-8} {1}", Me.GrpName, Me.FileName)
    End Function

  End Class

End Namespace
