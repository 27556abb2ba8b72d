' Provides WPF binding helpers: a converter that draws a 16x16 icon from a result type and a
' glyph-code parameter, a general type converter, a two-value equality test, and a grouped, sorted
' collection view over the workbook list. The converters keep no shared state except the Static
' brushes, geometry and pen inside ImageSourceConverter.Convert, which persist for the converter
' instance. The collection view binds its Source to WorkbookListManager.WorkbookList and calls
' View.Refresh whenever WorkbookListManager raises Changed, so grouping and sorting are reapplied
' to the current list.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Wpf

''' <summary>
''' Turns a ResultType value plus a glyph-code parameter into a DrawingImage; the parameter's first
''' six characters pick the overlay (Trf or Del, Src or Tgt) and its tail, after substitution, picks
''' the backdrop shape and color.
''' </summary>
Friend Class ImageSourceConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' A zero value means no result, so the binding shows no image; the value must be
		' convertible by CInt, otherwise this throws before the Select.
		If CInt(value) = 0 Then Return Nothing

		' The parameter is expected as mode, side and placeholder, e.g. "TrfSrcAll" or
		' "DelTgtItm"; "All" becomes a plural token and "Itm" a singular one.
		Dim sPar As String = DirectCast(parameter, String)

		' Example: ResultType.MissingRow with "DelSrcAll" yields "DelSrcRows", which draws two row
		' bars under a red cross.
		Select Case DirectCast(value, ResultType)
			Case ResultType.DifferentContent
				sPar = sPar.Replace("All", "Fmls").Replace("Itm", "Fml")
			Case ResultType.DifferentValue
				sPar = sPar.Replace("All", "Vals").Replace("Itm", "Val")
			Case ResultType.DifferentName
				sPar = sPar.Replace("All", "Names").Replace("Itm", "Name")
			Case ResultType.DifferentComment
				sPar = sPar.Replace("All", "Cmts").Replace("Itm", "Cmt")
			Case ResultType.DifferentFormat
				sPar = sPar.Replace("All", "Fmts").Replace("Itm", "Fmt")
			Case ResultType.MissingCol
				sPar = sPar.Replace("All", "Cols").Replace("Itm", "Col")
			Case ResultType.MissingRow
				sPar = sPar.Replace("All", "Rows").Replace("Itm", "Row")
			Case ResultType.DuplicateKey
				' Duplicates have no Trf glyph, so a Trf parameter returns Nothing in both
				' duplicate cases; DuplicateKey maps to Dup tokens and DuplicateRec to Key tokens.
				If sPar.StartsWith("Trf") Then Return Nothing
				sPar = sPar.Replace("All", "Dups").Replace("Itm", "Dup")
			Case ResultType.DuplicateRec
				If sPar.StartsWith("Trf") Then Return Nothing
				sPar = sPar.Replace("All", "Keys").Replace("Itm", "Key")
			' Any other nonzero ResultType raises, so a new enum member needs its own Case here
			' before it can be bound.
			Case Else
				Throw New Exception("invalid resulttype in ImageSourceConverter")
		End Select

		' Static locals are created on the first call and then reused by every later call on the
		' same converter instance.
		Static br_red As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(217, 0, 0))
		Static br_blue As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(35, 190, 247))
		Static geo3 As System.Windows.Media.RectangleGeometry = New System.Windows.Media.RectangleGeometry(New Rect(0, 0, 16, 16))
		Static pen0 As System.Windows.Media.Pen = New System.Windows.Media.Pen With {.Brush = System.Windows.Media.Brushes.Transparent, .Thickness = 0, .StartLineCap = PenLineCap.Flat, .EndLineCap = PenLineCap.Flat, .LineJoin = PenLineJoin.Miter}

		'an arrow whether this is a source or a target
		Dim sf_arrow As New PathGeometry
		' A new pen on each call, because its brush depends on the mode chosen below.
		Dim sp_arrow As System.Windows.Media.Pen = New System.Windows.Media.Pen With {.Thickness = 2, .StartLineCap = PenLineCap.Flat, .EndLineCap = PenLineCap.Flat, .LineJoin = PenLineJoin.Round}

		' The first six characters select the overlay: Trf draws an arrow (right side for Src,
		' left side for Tgt) in dark slate gray, Del draws a red cross on the same side. Any other
		' prefix leaves sf_arrow empty and sp_arrow without a brush, so no overlay appears.
		Dim glyphMode As String = Mid(sPar, 1, 6)
		Select Case glyphMode
			Case "TrfSrc"
				sf_arrow.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 6,11L 15,11 M 11,7L 15,11L 11,15")
				sp_arrow.Brush = System.Windows.Media.Brushes.DarkSlateGray
			Case "TrfTgt"
				sf_arrow.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,11L 10,11 M  5,7L  1,11L  5,15")
				sp_arrow.Brush = System.Windows.Media.Brushes.DarkSlateGray
			Case "DelSrc"
				sf_arrow.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 7,7L 15,15 M 7,15L 15,7")
				sp_arrow.Brush = br_red
			Case "DelTgt"
				sf_arrow.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,7L  9,15 M 1,15L  9,7")
				sp_arrow.Brush = br_red
		End Select

		' the backdrop symbol
		Dim sf_back As New PathGeometry

		' Matches everything from character 4 on, e.g. "TrfTgtCols" gives "TgtCols"; plural tokens
		' draw two or four shapes, singular tokens one, and an unmatched tail leaves sf_back
		' empty.
		Select Case Mid(sPar, 4)
			Case "SrcCols", "TgtCols"
				'column
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L  7,1L  7,15L 1,15L 1,1 Z M 9,1L 15,1L 15,15L 9,15L 9,1 Z")
			Case "SrcCol"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L  7,1L  7,15L 1,15L 1,1 Z")
			Case "TgtCol"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 9,1L 15,1L 15,15L 9,15L 9,1 Z")

			Case "SrcRows", "SrcDups", "SrcKeys"
				'rows
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L 15,1L 15, 7L 1, 7L 1,1 Z M 1,9L 15,9L 15,15L 1,15L 1,9 Z")
			Case "TgtRows", "TgtDups", "TgtKeys"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L 15,1L 15, 7L 1, 7L 1,1 Z M 1,9L 15,9L 15,15L 1,15L 1,9 Z")
			Case "SrcRow", "SrcDup", "SrcKey"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L 15,1L 15, 7L 1, 7L 1,1 Z")
			Case "TgtRow", "TgtDup", "TgtKey"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L 15,1L 15, 7L 1, 7L 1,1 Z")

			Case "SrcFmls", "SrcVals", "SrcFmts"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M  0, 1L  7, 1L  7, 7L  0, 7L  0, 1 Z M  9, 1L 16, 1L 16, 7L  9, 7L  9, 1 Z M  0, 9L  7, 9L  7,15L  0,15L  0, 9 ZM 16,15L  9,15L  9, 9L 16, 9L 16,15 Z")
			Case "TgtFmls", "TgtVals", "TgtFmts"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M  0, 1L  7, 1L  7, 7L  0, 7L  0, 1 Z M  9, 1L 16, 1L 16, 7L  9, 7L  9, 1 Z M  0, 9L  7, 9L  7,15L  0,15L  0, 9 ZM 16,15L  9,15L  9, 9L 16, 9L 16,15 Z")
			Case "SrcFml", "SrcVal", "SrcFmt"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M  0, 1L  7, 1L  7, 7L  0, 7L  0, 1 Z")
			Case "TgtFml", "TgtVal", "TgtFmt"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M  9, 1L 16, 1L 16, 7L  9, 7L  9, 1 Z")

			Case "SrcCmts"
				'comment
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 1,1L 12,1L 12, 4L  4, 4L  4,10L 1,10L 1,1 Z M 4,4L 15,4L 15,13L 4,13L 4,4 Z M 6,7L 13,7")
			Case "TgtCmts"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, "M 4,1L 15,1L 15,10L 12,10L 12,4L  4, 4L 4,1 Z M 1,4L 12,4L 12,13L 1,13L 1,4 Z M 6,7L 10,7")

			Case "SrcCmt"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, " M 1,2L 14,2L 14,11L  8,11L  4,15L 4,11L 1,11L 1,2 Z M 3,5L 11,5 M 3,8L  9,8")
			Case "TgtCmt"
				sf_back.SetValueEx(System.Windows.Media.PathGeometry.FiguresProperty, " M 2,2L 15,2L 15,11L 12,11L  9,15L 9,11L 2,11L 2,2 Z M 5,5L 13,5 M 7,8L 13,8")
		End Select

		Dim sp_symbol As New System.Windows.Media.Pen With {.Thickness = 1.5, .StartLineCap = PenLineCap.Round, .EndLineCap = PenLineCap.Round, .LineJoin = PenLineJoin.Round}
		' The color uses only six characters from position 4, so plural and singular share a
		' color: "DelTgtCols" and "DelTgtCol" both give "TgtCol" and YellowGreen. Comment tokens
		' get a SteelBlue outline instead of a fill; a tail with no Case leaves br_back Nothing
		' and sp_symbol without a brush.
		Dim br_back As System.Windows.Media.Brush = Nothing

		'determine the color
		Select Case Mid(sPar, 4, 6)
			Case "SrcCol", "SrcRow"
				br_back = br_blue
			Case "TgtCol", "TgtRow"
				br_back = System.Windows.Media.Brushes.YellowGreen
			Case "SrcDup", "TgtDup"
				br_back = System.Windows.Media.Brushes.MediumPurple
			Case "SrcKey", "TgtKey"
				br_back = System.Windows.Media.Brushes.SlateGray
			Case "SrcFml", "TgtFml"
				br_back = System.Windows.Media.Brushes.Gold
			Case "SrcVal", "TgtVal"
				br_back = System.Windows.Media.Brushes.Orange
			Case "SrcCmt", "TgtCmt"
				sp_symbol.Brush = System.Windows.Media.Brushes.SteelBlue
		End Select

		' Children are drawn in the order added, so the backdrop sits beneath the arrow or cross.
		Dim drawingGroupImage = New System.Windows.Media.DrawingGroup
		' This invisible 16x16 rectangle, with no fill and the zero-width transparent pen0, fixes
		' the drawing bounds so each icon keeps the same size and origin whichever glyph parts are
		' present.
		drawingGroupImage.Children.Add(New System.Windows.Media.GeometryDrawing(Nothing, pen0, geo3))
		drawingGroupImage.Children.Add(New System.Windows.Media.GeometryDrawing(br_back, sp_symbol, sf_back))
		drawingGroupImage.Children.Add(New System.Windows.Media.GeometryDrawing(Nothing, sp_arrow, sf_arrow))
		Return New DrawingImage(drawingGroupImage)

	End Function


	''' <summary>
	''' Only one-way bindings are supported; converting back throws.
	''' </summary>
	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

''' <summary>
''' Converts a bound value to the binding's target type through the TypeConverter registered for
''' that type.
''' </summary>
Friend Class UniversalValueConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim converter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(targetType)
		Try
			' Direct conversion is tried first; otherwise the value's string form is parsed, e.g.
			' an Integer 5 bound to a Double target goes through "5". The culture argument is not
			' passed, so ConvertFrom uses the current culture.
			If converter.CanConvertFrom(value.GetType) Then
				Return converter.ConvertFrom(value)
			Else
				Return converter.ConvertFrom(value.ToString)
			End If
		Catch ex As Exception
			' Any failure, including a Nothing value whose GetType throws, returns the value
			' unchanged instead of breaking the binding.
			Return value
		End Try
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

''' <summary>
''' Reports whether the first two bound values are equal; any further values are ignored.
''' </summary>
Friend Class EqualityConverter
	Implements System.Windows.Data.IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		' With fewer than two values the result is False instead of an index error.
		If values.Length < 2 Then Return False
		' Object.Equals on boxed values also compares types, so Integer 1 and Long 1 are unequal;
		' a Nothing first value throws.
		Return values(0).Equals(values(1))
	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New System.NotImplementedException()
	End Function
End Class

''' <summary>
''' Collection view over the workbook list, grouped by GrpName and sorted by Grp, then Idx.
''' </summary>
Friend Class WorkbookListViewSource
	Inherits System.Windows.Data.CollectionViewSource

	Sub New()

		MyBase.New()

		GroupDescriptions.Add(New System.Windows.Data.PropertyGroupDescription("GrpName"))
		' Sort keys apply in the order added: Grp first, with Idx breaking ties inside a group.
		SortDescriptions.Add(New System.ComponentModel.SortDescription("Grp", System.ComponentModel.ListSortDirection.Ascending))
		SortDescriptions.Add(New System.ComponentModel.SortDescription("Idx", System.ComponentModel.ListSortDirection.Ascending))

		Dim binding = New System.Windows.Data.Binding()
		binding.Source = WorkbookListManager.WorkbookList
		binding.Mode = System.Windows.Data.BindingMode.OneWay
		' Use a binding with the CollectionViewSource.Source attached property, 
		' which works like the ItemsSource property for collection views.
		' With this binding, we're asking the system to automatically keep the
		' view's source collection in sync with the original collection.
		System.Windows.Data.BindingOperations.SetBinding(Me, System.Windows.Data.CollectionViewSource.SourceProperty, binding)

		' Recomputes grouping and sorting each time WorkbookListManager raises Changed; the
		' handler is never removed, so it stays subscribed as long as the event holds it.
		AddHandler WorkbookListManager.Changed, Sub() View.Refresh()

	End Sub

End Class

End Namespace
