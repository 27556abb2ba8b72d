' Defines the WPF ribbon pane's shared command objects and the lookup data that goes with them.
' Plain RoutedCommands serve the file and regex dialogs, the results grid and the column list box.
' Actipro RibbonCommands take their label text from My.Resources and often carry an enum value in
' Tag, so one handler can read Tag to learn the chosen dock position, arrange style, scope or
' flag. InitDic fills dicCommandsResourceIDs when the type is initialized, mapping command names
' to resource property names. The four ApplicationCommands New, Open, Save and SaveAs get their
' labels only when RegisterUIProvidersForNonRibbonCommands runs, and UnregisterDefaultInput strips
' their key gestures.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports Microsoft.Office.Core.MsoCTPDockPosition
Imports Microsoft.Office.Interop.Excel.XlArrangeStyle
Imports ActiproSoftware.Windows.Controls.Ribbon
Imports ActiproSoftware.Windows.Controls.Ribbon.Controls
Imports ActiproSoftware.Windows.Controls.Ribbon.Input
Imports ActiproSoftware.Utilities

Namespace Wpf
''' <summary>
''' Every member is Shared and is created by the type initializer in textual order, so the first
''' access to any member builds all the commands and runs InitDic once.
''' </summary>
Class Commands

    '---VARIABLES
    Friend Shared dicCommandsResourceIDs As Dictionary(Of String, String) = InitDic()
    ''' <summary>
    ''' Stays Nothing until RegisterUIProvidersForNonRibbonCommands runs. Each call replaces it with
    ''' a fresh dictionary keyed "New", "Open", "Save" and "SaveAs".
    ''' </summary>
    Friend Shared dicCommandsUIProvider As Dictionary(Of String, RibbonCommandUIProvider)
    ' Filecommands
    Shared Property FileDialog As New RoutedCommand("FileDialog", GetType(System.Windows.Controls.Button))
    ' ResultCommands
    Shared Property ResultsInsert As New RoutedCommand("Insert", GetType(UserControl))
    ''' <summary>
    ''' The result commands carry only a name and the owner type UserControl, with no label. Because
    ''' they are routed, they take effect only where a CommandBinding on an element in the route
    ''' handles them.
    ''' </summary>
    Shared Property ResultsDelete As New RoutedCommand("Delete", GetType(UserControl))
    Shared Property ResultsUpdate As New RoutedCommand("Update", GetType(UserControl))
    Shared Property ResultsNavigate As New RoutedCommand("Navigate", GetType(UserControl))
    ' DatabaseCommands
    Shared Property DBAddKey As New RoutedCommand("DBAddKey", GetType(Grid))
    ' RegexDialogCommand
    Shared Property RGDialog As New RoutedCommand("RGDialog", GetType(System.Windows.Controls.Button))
    ' ListBox user defined column commands
    Shared Property ListBoxClear As New RoutedCommand("ListBoxClear", GetType(ListBox))
    ''' <summary>
    ''' The list box commands have no label and no entry in dicCommandsResourceIDs. Their text must
    ''' come from the XAML that uses them.
    ''' </summary>
    Shared Property ListBoxDelete As New RoutedCommand("ListBoxDelete", GetType(ListBox))
    Shared Property ListBoxMoveUp As New RoutedCommand("ListBoxMoveUp", GetType(ListBox))
    Shared Property ListBoxMoveDown As New RoutedCommand("ListBoxMoveDown", GetType(ListBox))
    ' Main Execute Commands
    Shared Property CancelExec As New RibbonCommand("CancelExec", GetType(System.Windows.Controls.Button), My.Resources.ButtonNodesCancel)
    ''' <summary>
    ''' Unlike its neighbours, DocumentRemove gets no label resource, and InitDic has no entry for
    ''' it.
    ''' </summary>
    Shared Property DocumentRemove As New RibbonCommand("DocumentRemove", GetType(RecentDocumentMenu))
    ''' <summary>
    ''' The label resource passed here is the same one InitDic records under the key "Reload", so
    ''' either route to the text finds the same property.
    ''' </summary>
    Shared Property Reload As New RibbonCommand("Reload", GetType(System.Windows.Controls.Button), My.Resources.ApplicationCommandReloadLabel)
    Shared Property Swap As New RibbonCommand("Swap", GetType(System.Windows.Controls.Button), My.Resources.ApplicationCommandSwapLabel)
    Shared Property License As New RibbonCommand("License", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationLicenseButton)
    Shared Property Upgrade As New RibbonCommand("Upgrade", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationUpgradeButton)
    ''' <summary>
    ''' The name "Update" is also used by ResultsUpdate. The "Update" key in dicCommandsResourceIDs
    ''' names this button's resource, so a lookup by name alone returns this command's label
    ''' resource.
    ''' </summary>
    Shared Property Update As New RibbonCommand("Update", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationUpdateButton)
    ' Ribbon View Menu Commands
    Shared Property FormClose As New RibbonCommand("FormClose", GetType(Ribbon), My.Resources.RibbonMenuClose)
    ''' <summary>
    ''' FormClose and FormMinimize set no Tag. The dock commands that follow put an
    ''' MsoCTPDockPosition value in Tag, so one handler can dock the task pane by reading Tag.
    ''' </summary>
    Shared Property FormMinimize As New RibbonCommand("FormMinimize", GetType(Ribbon), My.Resources.RibbonMenuMinimize)
    ''' <summary>
    ''' The value msoCTPDockPositionLeft comes from the MsoCTPDockPosition import, so it is written
    ''' without the enum's type name.
    ''' </summary>
    Shared Property DockLeft As New RibbonCommand("DockLeft", GetType(Ribbon), My.Resources.RibbonMenuDockLeft) With {.Tag = msoCTPDockPositionLeft}
    Shared Property DockFloat As New RibbonCommand("DockFloat", GetType(Ribbon), My.Resources.RibbonMenuDockFloat) With {.Tag = msoCTPDockPositionFloating}
    Shared Property DockRight As New RibbonCommand("DockRight", GetType(Ribbon), My.Resources.RibbonMenuDockRight) With {.Tag = msoCTPDockPositionRight}
    ' Ribbon Settings Menu Commands
    Shared Property SettingsLoad As New RibbonCommand("SettingsLoad", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationSettingsLoad)
    Shared Property SettingsSave As New RibbonCommand("SettingsSave", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationSettingsSave)
    Shared Property SettingsReset As New RibbonCommand("SettingsReset", GetType(System.Windows.Controls.Button), My.Resources.RibbonApplicationSettingsReset)
    ''' <summary>
    ''' Tag is read from My.Settings.ArrangeStyle only once, at type initialization. A later change
    ''' to that setting does not reach this Tag unless code assigns the Tag again.
    ''' </summary>
    Shared Property ArrangeWindowsDefault As New RibbonCommand("ArrangeWindowsDefault", GetType(Ribbon), My.Resources.RibbonMenuArrange) With {.Tag = My.Settings.ArrangeStyle}
    ''' <summary>
    ''' The horizontal and vertical commands hold fixed XlArrangeStyle values in Tag, which Excel's
    ''' window-arrange call accepts.
    ''' </summary>
    Shared Property ArrangeWindowsHorizontal As New RibbonCommand("ArrangeWindowsHorizontal", GetType(Ribbon), My.Resources.RibbonMenuArrangeHorizontal) With {.Tag = xlArrangeStyleHorizontal}
    Shared Property ArrangeWindowsVertical As New RibbonCommand("ArrangeWindowsVertical", GetType(Ribbon), My.Resources.RibbonMenuArrangeVertical) With {.Tag = xlArrangeStyleVertical}
    ' Sheet pair selection commands
    Shared Property PairAdd As New RibbonCommand("PairAdd", GetType(Ribbon), My.Resources.SelectWorksheetsButtonAddToolTip)
    ''' <summary>
    ''' The pair commands set no Tag, so their handlers must tell them apart by the command itself.
    ''' </summary>
    Shared Property PairsAdd As New RibbonCommand("PairsAdd", GetType(Ribbon), My.Resources.SelectWorksheetsButtonFillToolTip)
    Shared Property PairsClear As New RibbonCommand("PairsClear", GetType(Ribbon), My.Resources.SelectWorksheetsButtonClearToolTip)
    ' Execute commands
    Shared Property ExecuteStart As New RibbonCommand("ExecuteStart", GetType(Ribbon), My.Resources.ExecuteStart) With {.Tag = Nothing}
    Shared Property ExecuteRefresh As New RibbonCommand("ExecuteRefresh", GetType(Ribbon), My.Resources.ExecuteRefresh) With {.Tag = Nothing}
    Shared Property ExecuteScopePopup As New RibbonCommand("ExecuteScopePopup", GetType(Ribbon), My.Resources.ExecuteScope) With {.Tag = Nothing}
    ''' <summary>
    ''' ExecuteScopeAll and ExecuteScopeActive carry ExecuteScope values, so a shared handler can
    ''' copy Tag into the run settings.
    ''' </summary>
    Shared Property ExecuteScopeAll As New RibbonCommand("ExecuteScopeAll", GetType(Ribbon), My.Resources.ExecuteScope_All) With {.Tag = ExecuteScope.All}
    Shared Property ExecuteScopeActive As New RibbonCommand("ExecuteScopeActive", GetType(Ribbon), My.Resources.ExecuteScope_Active) With {.Tag = ExecuteScope.Active}
    ' Sheet matching commands
    Shared Property MatchScopeAll As New RibbonCommand("MatchScopeAll", GetType(Ribbon), My.Resources.MatchScope_All) With {.Tag = MatchScope.All}
    Shared Property MatchScopeFirst As New RibbonCommand("MatchScopeFirst", GetType(Ribbon), My.Resources.MatchScope_First) With {.Tag = MatchScope.First}
    Shared Property MatchScopeNone As New RibbonCommand("MatchScopeNone", GetType(Ribbon), My.Resources.MatchScope_None) With {.Tag = MatchScope.None}
    ''' <summary>
    ''' The MatchProperty commands work the same way, with one MatchProperty value per command.
    ''' </summary>
    Shared Property MatchPropertyName As New RibbonCommand("MatchPropertyName", GetType(Ribbon), My.Resources.MatchProperty_Name) With {.Tag = MatchProperty.Name}
    Shared Property MatchPropertyIndex As New RibbonCommand("MatchPropertyIndex", GetType(Ribbon), My.Resources.MatchProperty_Index) With {.Tag = MatchProperty.Index}
    Shared Property MatchPropertyCodeName As New RibbonCommand("MatchPropertyCodeName", GetType(Ribbon), My.Resources.MatchProperty_CodeName) With {.Tag = MatchProperty.CodeName}
    ''' <summary>
    ''' The include commands carry MatchIncludeFlag values. How the handler combines them is decided
    ''' outside this class.
    ''' </summary>
    Shared Property MatchIncludeEmpty As New RibbonCommand("MatchIncludeEmpty", GetType(Ribbon), My.Resources.MatchIncludeFlag_EmptySheets) With {.Tag = MatchIncludeFlag.EmptySheets}
    Shared Property MatchIncludeHidden As New RibbonCommand("MatchIncludeHidden", GetType(Ribbon), My.Resources.MatchIncludeFlag_HiddenSheets) With {.Tag = MatchIncludeFlag.HiddenSheets}
    Shared Property MatchIncludeProtected As New RibbonCommand("MatchIncludeProtected", GetType(Ribbon), My.Resources.MatchIncludeFlag_ProtectedSheets) With {.Tag = MatchIncludeFlag.ProtectedSheets}
    ' Sheet content flags
    Shared Property ContentPopup As New RibbonCommand("ContentPopup", GetType(Ribbon), My.Resources.ContentFlag) With {.Tag = Nothing}
    ''' <summary>
    ''' The content commands carry ContentFlag values, and ContentPopup above has Tag Nothing.
    ''' </summary>
    Shared Property ContentComments As New RibbonCommand("ContentComments", GetType(Ribbon), My.Resources.ContentFlag_Comments) With {.Tag = ContentFlag.Comments}
    Shared Property ContentNames As New RibbonCommand("ContentNames", GetType(Ribbon), My.Resources.ContentFlag_Names) With {.Tag = ContentFlag.Names}
    ' Formatting flag commands
    Shared Property FormatsPopup As New RibbonCommand("FormatsPopup", GetType(Ribbon), My.Resources.FormatFlag) With {.Tag = Nothing}
    ''' <summary>
    ''' FormatsPopup and FormatsExecute both use the FormatFlag resource, so they show the same
    ''' text. Only the command object tells them apart, since both Tags are Nothing.
    ''' </summary>
    Shared Property FormatsExecute As New RibbonCommand("FormatsExecute", GetType(Ribbon), My.Resources.FormatFlag) With {.Tag = Nothing}
    Shared Property FormatsEnabled As New RibbonCommand("FormatsEnabled", GetType(Ribbon), My.Resources.FormatFlag_Enabled) With {.Tag = FormatFlag.Enabled}
    Shared Property FormatsAlignment As New RibbonCommand("FormatsAlignment", GetType(Ribbon), My.Resources.FormatFlag_Alignment) With {.Tag = FormatFlag.Alignment}
    Shared Property FormatsBorder As New RibbonCommand("FormatsBorder", GetType(Ribbon), My.Resources.FormatFlag_Border) With {.Tag = FormatFlag.Border}
    Shared Property FormatsFont As New RibbonCommand("FormatsFont", GetType(Ribbon), My.Resources.FormatFlag_Font) With {.Tag = FormatFlag.Font}
    Shared Property FormatsNumber As New RibbonCommand("FormatsNumber", GetType(Ribbon), My.Resources.FormatFlag_Number) With {.Tag = FormatFlag.Number}
    Shared Property FormatsPattern As New RibbonCommand("FormatsPattern", GetType(Ribbon), My.Resources.FormatFlag_Pattern) With {.Tag = FormatFlag.Pattern}
    Shared Property FormatsProtection As New RibbonCommand("FormatsProtection", GetType(Ribbon), My.Resources.FormatFlag_Protection) With {.Tag = FormatFlag.Protection}
    ' Filter flag commands
    Shared Property FilterPopup As New RibbonCommand("FilterPopup", GetType(Ribbon), My.Resources.FilterFlag) With {.Tag = Nothing}
    ''' <summary>
    ''' FilterExecute shares the FilterFlag resource with FilterPopup, the same pairing as in the
    ''' formats group.
    ''' </summary>
    Shared Property FilterExecute As New RibbonCommand("FilterExecute", GetType(Ribbon), My.Resources.FilterFlag) With {.Tag = Nothing}
    Shared Property FilterEnabled As New RibbonCommand("FilterEnabled", GetType(Ribbon), My.Resources.FilterFlag_Enabled) With {.Tag = FilterFlag.Enabled}
    Shared Property FilterStringCase As New RibbonCommand("FilterStringCase", GetType(Ribbon), My.Resources.FilterFlag_StringCase) With {.Tag = FilterFlag.StringCase}
    Shared Property FilterStringSpace As New RibbonCommand("FilterStringSpace", GetType(Ribbon), My.Resources.FilterFlag_StringSpace) With {.Tag = FilterFlag.StringSpace}
    Shared Property FilterDatatype As New RibbonCommand("FilterDatatype", GetType(Ribbon), My.Resources.FilterFlag_Datatype) With {.Tag = FilterFlag.Datatype}
    Shared Property FilterConstants As New RibbonCommand("FilterConstants", GetType(Ribbon), My.Resources.FilterFlag_Constants) With {.Tag = FilterFlag.Constants}
    Shared Property FilterFormulas As New RibbonCommand("FilterFormulas", GetType(Ribbon), My.Resources.FilterFlag_Formulas) With {.Tag = FilterFlag.Formulas}
    Shared Property FilterHiddenCols As New RibbonCommand("FilterHiddenCols", GetType(Ribbon), My.Resources.FilterFlag_HiddenCols) With {.Tag = FilterFlag.HiddenCols}
    Shared Property FilterHiddenRows As New RibbonCommand("FilterHiddenRows", GetType(Ribbon), My.Resources.FilterFlag_HiddenRows) With {.Tag = FilterFlag.HiddenRows}
    Shared Property FilterSameValues As New RibbonCommand("FilterSameValues", GetType(Ribbon), My.Resources.FilterFlag_SameValues) With {.Tag = FilterFlag.SameValues}
    Shared Property FilterDiffValues As New RibbonCommand("FilterDiffValues", GetType(Ribbon), My.Resources.FilterFlag_DiffValues) With {.Tag = FilterFlag.DiffValues}
    Shared Property FilterRelativeTolerance As New RibbonCommand("FilterRelativeTolerance", GetType(Ribbon), My.Resources.FilterFlag_RelativeTolerance) With {.Tag = FilterFlag.RelativeTolerance}
    ''' <summary>
    ''' FilterTolerance is built without label text or Tag. Its dicCommandsResourceIDs entry names
    ''' RibbonFilterToleranceLabel, and that resource is not passed here.
    ''' </summary>
    Shared Property FilterTolerance As New RibbonCommand("FilterTolerance", GetType(Ribbon))
    ''' <summary>
    ''' The two syntax commands carry FilterSyntax values, Like and RegEx.
    ''' </summary>
    Shared Property FilterSyntaxLike As New RibbonCommand("FilterSyntaxLike", GetType(Ribbon), My.Resources.FilterSyntax_Like) With {.Tag = FilterSyntax.Like}
    Shared Property FilterSyntaxRegEx As New RibbonCommand("FilterSyntaxRegEx", GetType(Ribbon), My.Resources.FilterSyntax_RegEx) With {.Tag = FilterSyntax.RegEx}
    ' Highlight commands
    Shared Property HighlightPopup As New RibbonCommand("HighlightPopup", GetType(Ribbon), My.Resources.HighlightType) With {.Tag = Nothing}
    Shared Property HighlightExecute As New RibbonCommand("HighlightExecute", GetType(Ribbon), My.Resources.HighlightType) With {.Tag = Nothing}
    ''' <summary>
    ''' HighlightUndo and HighlightNone both carry HighlightType.None. A handler that branches on
    ''' Tag alone cannot tell them apart.
    ''' </summary>
    Shared Property HighlightUndo As New RibbonCommand("HighlightUndo", GetType(Ribbon), My.Resources.HighlightType_Undo) With {.Tag = HighlightType.None}
    Shared Property HighlightNone As New RibbonCommand("HighlightNone", GetType(Ribbon), My.Resources.HighlightType_None) With {.Tag = HighlightType.None}
    Shared Property HighlightStandard As New RibbonCommand("HighlightStandard", GetType(Ribbon), My.Resources.HighlightType_Standard) With {.Tag = HighlightType.Standard}
    ''' <summary>
    ''' HighlightWithReset and HighlightStandard carry distinct HighlightType values.
    ''' </summary>
    Shared Property HighlightWithReset As New RibbonCommand("HighlightWithReset", GetType(Ribbon), My.Resources.HighlightType_WithReset) With {.Tag = HighlightType.WithReset}
    ' Report Flag commands
    Shared Property ReportPopup As New RibbonCommand("ReportPopup", GetType(Ribbon), My.Resources.ReportType) With {.Tag = Nothing}
    Shared Property ReportExecute As New RibbonCommand("ReportExecute", GetType(Ribbon), My.Resources.ReportType) With {.Tag = Nothing}
    ''' <summary>
    ''' Visual Basic is case-insensitive, so reportType here names the same type as ReportType.
    ''' </summary>
    Shared Property ReportNone As New RibbonCommand("ReportNone", GetType(Ribbon), My.Resources.ReportType_None) With {.Tag = reportType.None}
    Shared Property ReportStandard As New RibbonCommand("ReportStandard", GetType(Ribbon), My.Resources.ReportType_Standard) With {.Tag = reportType.Standard}
    Shared Property ReportHyperlinks As New RibbonCommand("ReportHyperlinks", GetType(Ribbon), My.Resources.ReportType_Hyperlinks) With {.Tag = reportType.Hyperlinks}
    Shared Property ReportXmlWorkbook As New RibbonCommand("ReportXmlWorkbook", GetType(Ribbon), My.Resources.ReportType_XmlWorkbook) With {.Tag = reportType.XmlWorkbook}
    Shared Property ReportXmlOnly As New RibbonCommand("ReportXmlOnly", GetType(Ribbon), My.Resources.ReportType_XmlOnly) With {.Tag = reportType.XmlOnly}
    ' Outline flag commands
    Shared Property OutlinePopup As New RibbonCommand("OutlinePopup", GetType(Ribbon), My.Resources.OutlineFlag)
    Shared Property OutlineExecute As New RibbonCommand("OutlineExecute", GetType(Ribbon), My.Resources.OutlineFlag)
    ''' <summary>
    ''' Each outline option carries one OutlineFlag value in Tag.
    ''' </summary>
    Shared Property OutlineEnabled As New RibbonCommand("OutlineEnabled", GetType(Ribbon), My.Resources.OutlineFlag_Enabled) With {.Tag = OutlineFlag.Enabled}
    Shared Property OutlineMissingCols As New RibbonCommand("OutlineMissingCols", GetType(Ribbon), My.Resources.OutlineFlag_MissingCols) With {.Tag = OutlineFlag.MissingCols}
    Shared Property OutlineMissingRows As New RibbonCommand("OutlineMissingRows", GetType(Ribbon), My.Resources.OutlineFlag_MissingRows) With {.Tag = OutlineFlag.MissingRows}
    Shared Property OutlineDuplicateRows As New RibbonCommand("OutlineDuplicateRows", GetType(Ribbon), My.Resources.OutlineFlag_DuplicateRows) With {.Tag = OutlineFlag.DuplicateRows}
    Shared Property OutlineIdenticalRows As New RibbonCommand("OutlineIdenticalRows", GetType(Ribbon), My.Resources.OutlineFlag_IdenticalRows) With {.Tag = OutlineFlag.IdenticalRows}
    Shared Property OutlineDifferentRows As New RibbonCommand("OutlineDifferentRows", GetType(Ribbon), My.Resources.OutlineFlag_DifferentRows) With {.Tag = OutlineFlag.DifferentRows}

    '---INTERFACE
    Private Shared Function InitDic() As Dictionary(Of String, String)

        ' Dictionary.Add throws ArgumentException on a duplicate key. Because this runs inside the
        ' type initializer, a repeated key would surface as a TypeInitializationException and
        ' leave the whole Commands class unusable.
        Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' Each value is the name of the My.Resources property that gave the command its label. For
        ' example, "DockLeft" maps to "RibbonMenuDockLeft", which matches
        ' My.Resources.RibbonMenuDockLeft in the DockLeft constructor.
        dic.Add("DockLeft", "RibbonMenuDockLeft")
        dic.Add("DockFloat", "RibbonMenuDockFloat")
        dic.Add("DockRight", "RibbonMenuDockRight")
        dic.Add("FormClose", "RibbonMenuClose")
        dic.Add("FormMinimize", "RibbonMenuMinimize")
        dic.Add("CancelExec", "ButtonNodesCancel")
        ' "New", "Open", "Save" and "SaveAs" have no property in this class. They match the
        ' ApplicationCommands labelled in RegisterUIProvidersForNonRibbonCommands, with the same
        ' resource names.
        dic.Add("New", "ApplicationCommandNewLabel")
        dic.Add("Open", "ApplicationCommandOpenLabel")
        dic.Add("Save", "ApplicationCommandSaveLabel")
        dic.Add("SaveAs", "ApplicationCommandSaveAsLabel")
        dic.Add("Reload", "ApplicationCommandReloadLabel")
        dic.Add("Swap", "ApplicationCommandSwapLabel")
        dic.Add("ArrangeWindowsHorizontal", "RibbonMenuArrangeHorizontal")
        dic.Add("ArrangeWindowsVertical", "RibbonMenuArrangeVertical")
        dic.Add("ArrangeWindowsDefault", "RibbonMenuArrange")
        dic.Add("PairAdd", "SelectWorksheetsButtonAddToolTip")
        dic.Add("PairsAdd", "SelectWorksheetsButtonFillToolTip")
        dic.Add("PairsClear", "SelectWorksheetsButtonClearToolTip")
        dic.Add("License", "RibbonApplicationLicenseButton")
        dic.Add("Upgrade", "RibbonApplicationUpgradeButton")
        dic.Add("Update", "RibbonApplicationUpdateButton")
        dic.Add("SettingsLoad", "RibbonApplicationSettingsLoad")
        dic.Add("SettingsSave", "RibbonApplicationSettingsSave")
        dic.Add("SettingsReset", "RibbonApplicationSettingsReset")
        ' Key and value can be identical, as with "ExecuteStart", when the resource carries the
        ' same name as the command.
        dic.Add("ExecuteStart", "ExecuteStart")
        dic.Add("ExecuteRefresh", "ExecuteRefresh")
        dic.Add("ExecuteScopePopup", "ExecuteScope")
        dic.Add("ExecuteScopeAll", "ExecuteScope_All")
        dic.Add("ExecuteScopeActive", "ExecuteScope_Active")
        dic.Add("MatchScopeAll", "MatchScope_All")
        dic.Add("MatchScopeFirst", "MatchScope_First")
        dic.Add("MatchScopeNone", "MatchScope_None")
        dic.Add("MatchPropertyName", "MatchProperty_Name")
        dic.Add("MatchPropertyIndex", "MatchProperty_Index")
        dic.Add("MatchPropertyCodeName", "MatchProperty_CodeName")
        dic.Add("MatchIncludeEmpty", "MatchIncludeFlag_EmptySheets")
        dic.Add("MatchIncludeHidden", "MatchIncludeFlag_HiddenSheets")
        dic.Add("MatchIncludeProtected", "MatchIncludeFlag_ProtectedSheets")
        dic.Add("ContentPopup", "ContentFlag")
        dic.Add("ContentComments", "ContentFlag_Comments")
        dic.Add("ContentNames", "ContentFlag_Names")
        dic.Add("FormatsPopup", "FormatFlag")
        ' Values may repeat: "FormatsPopup" and "FormatsExecute" both map to "FormatFlag". Only
        ' the keys must be unique.
        dic.Add("FormatsExecute", "FormatFlag")
        dic.Add("FormatsEnabled", "FormatFlag_Enabled")
        dic.Add("FormatsAlignment", "FormatFlag_Alignment")
        dic.Add("FormatsBorder", "FormatFlag_Border")
        dic.Add("FormatsFont", "FormatFlag_Font")
        dic.Add("FormatsNumber", "FormatFlag_Number")
        dic.Add("FormatsPattern", "FormatFlag_Pattern")
        dic.Add("FormatsProtection", "FormatFlag_Protection")
        dic.Add("FilterPopup", "FilterFlag")
        dic.Add("FilterExecute", "FilterFlag")
        dic.Add("FilterEnabled", "FilterFlag_Enabled")
        dic.Add("FilterStringCase", "FilterFlag_StringCase")
        dic.Add("FilterStringSpace", "FilterFlag_StringSpace")
        dic.Add("FilterDatatype", "FilterFlag_Datatype")
        dic.Add("FilterConstants", "FilterFlag_Constants")
        dic.Add("FilterFormulas", "FilterFlag_Formulas")
        dic.Add("FilterHiddenCols", "FilterFlag_HiddenCols")
        dic.Add("FilterHiddenRows", "FilterFlag_HiddenRows")
        dic.Add("FilterSameValues", "FilterFlag_SameValues")
        dic.Add("FilterDiffValues", "FilterFlag_DiffValues")
        dic.Add("FilterRelativeTolerance", "FilterFlag_RelativeTolerance")
        ' This entry is the only place FilterTolerance is tied to a label resource.
        dic.Add("FilterTolerance", "RibbonFilterToleranceLabel")
        dic.Add("FilterSyntaxRegEx", "FilterSyntax_RegEx")
        dic.Add("FilterSyntaxLike", "FilterSyntax_Like")
        dic.Add("HighlightPopup", "HighlightType")
        dic.Add("HighlightExecute", "HighlightType")
        dic.Add("HighlightNone", "HighlightType_None")
        ' HighlightUndo maps to its own resource, HighlightType_Undo, even though its Tag matches
        ' HighlightNone.
        dic.Add("HighlightUndo", "HighlightType_Undo")
        dic.Add("HighlightStandard", "HighlightType_Standard")
        dic.Add("HighlightWithReset", "HighlightType_WithReset")
        dic.Add("ReportPopup", "ReportType")
        dic.Add("ReportExecute", "ReportType")
        dic.Add("ReportNone", "ReportType_None")
        dic.Add("ReportStandard", "ReportType_Standard")
        dic.Add("ReportHyperlinks", "ReportType_Hyperlinks")
        dic.Add("ReportXmlWorkbook", "ReportType_XmlWorkbook")
        dic.Add("ReportXmlOnly", "ReportType_XmlOnly")
        dic.Add("OutlinePopup", "OutlineFlag")
        dic.Add("OutlineExecute", "OutlineFlag")
        dic.Add("OutlineEnabled", "OutlineFlag_Enabled")
        dic.Add("OutlineMissingCols", "OutlineFlag_MissingCols")
        dic.Add("OutlineMissingRows", "OutlineFlag_MissingRows")
        dic.Add("OutlineDuplicateRows", "OutlineFlag_DuplicateRows")
        dic.Add("OutlineIdenticalRows", "OutlineFlag_IdenticalRows")
        dic.Add("OutlineDifferentRows", "OutlineFlag_DifferentRows")

        ' The returned dictionary becomes the shared dicCommandsResourceIDs. It is not read-only,
        ' so any Friend code can still add or change entries.
        Return dic

    End Function

    ''' <summary>
    ''' ApplicationCommands are static WPF objects, so clearing their InputGestures removes the
    ''' default key bindings, such as Ctrl+N, Ctrl+O and Ctrl+S, for every element in the process,
    ''' not only this pane.
    ''' </summary>
    Public Shared Sub UnregisterDefaultInput()
        ApplicationCommands.[New].InputGestures.Clear()
        ApplicationCommands.Open.InputGestures.Clear()
        ApplicationCommands.Save.InputGestures.Clear()
        ApplicationCommands.SaveAs.InputGestures.Clear()
    End Sub

    ''' <summary>
    ''' Register the UI providers for ApplicationCommands not on button (see Navigator tips)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RegisterUIProvidersForNonRibbonCommands()

        ' Each call builds a new dictionary, so providers from an earlier call are no longer
        ' reachable through this field.
        dicCommandsUIProvider = New Dictionary(Of String, RibbonCommandUIProvider)

        ' The label text is read from My.Resources when this line runs, so it reflects the
        ' resource culture in effect at that moment.
        dicCommandsUIProvider.Add("New", New RibbonCommandUIProvider(My.Resources.ApplicationCommandNewLabel))
        dicCommandsUIProvider.Add("Open", New RibbonCommandUIProvider(My.Resources.ApplicationCommandOpenLabel))
        dicCommandsUIProvider.Add("Save", New RibbonCommandUIProvider(My.Resources.ApplicationCommandSaveLabel))
        dicCommandsUIProvider.Add("SaveAs", New RibbonCommandUIProvider(My.Resources.ApplicationCommandSaveAsLabel))

        ' The provider is fetched from the dictionary instead of being built again, so the object
        ' registered with RibbonCommandUIManager is the same one stored in dicCommandsUIProvider.
        RibbonCommandUIManager.Register(ApplicationCommands.[New], dicCommandsUIProvider("New"))
        RibbonCommandUIManager.Register(ApplicationCommands.Open, dicCommandsUIProvider("Open"))
        RibbonCommandUIManager.Register(ApplicationCommands.Save, dicCommandsUIProvider("Save"))
        RibbonCommandUIManager.Register(ApplicationCommands.SaveAs, dicCommandsUIProvider("SaveAs"))

    End Sub

End Class
End Namespace
