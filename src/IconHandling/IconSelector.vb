' Maps a control's icon attribute, or failing that its caption, to a PNG in an "icons" folder
' under the application path, and returns the loaded image. Icon is the entry point. An explicit
' attribute name is used as given. A caption is stripped of "&" and spaces, then normalised
' through Synonym2MainEntry, the exact-name strict list, and an ordered substring search of the
' loose list. IconImage then loads the file and caches the result per name, including misses, in a
' module-level dictionary that lives for the whole process. IconFile keeps a separate cache that
' records only whether each file exists.
Imports System.IO

Namespace IconHandling
''' <summary>
''' Module-level state: both lists and both caches are shared by every caller, and the caches are
''' filled lazily on first request for each name.
''' </summary>
Module IconSelector

#Region "Lists"
    ''' <summary>
    ''' Names accepted exactly as they are after synonym mapping, with a case-sensitive match
    ''' through List.Contains. A caption-derived name found here skips the loose substring search
    ''' entirely.
    ''' </summary>
    Private lstIconStrictList As List(Of String) = New List(Of String) From {
        "Add",
        "AddToFavorites",
        "Address",
        "AddRecord",
        "Access",
        "AddFragment",
        "AddIn",
        "Application",
        "Area",
        "Array",
        "Attachment",
        "AutoCorrect",
        "AutoRecover",
        "Average",
        "AxisFields",
        "Background",
        "Bevel",
        "Bold",
        "Books",
        "Boolean",
        "Border",
        "BoundObjectFrame",
        "Bullets",
        "Button",
        "Calculator",
        "CalculateFull",
        "CellFormat",
        "Chart",
        "ChartArea",
        "ChartDataTable",
        "ChartFloor",
        "ChartGroup",
        "ChartTitle",
        "ChartWall",
        "CheckBox",
        "Class",
        "Clear",
        "Close",
        "CloseAllItems",
        "Cell",
        "CodeVBA",
        "CodeExplorer",
        "Collection",
        "Color",
        "ComboBox",
        "Connection",
        "Container",
        "Comment",
        "CompactRepair",
        "Constant",
        "ControlTitle",
        "ControlPaddingMedium",
        "ControlType",
        "Conversion",
        "Copy",
        "Count",
        "CopyFolder",
        "CopyToFolder",
        "Currency",
        "CustomView",
        "Cut",
        "DatabaseRelationships",
        "Datasheet",
        "DataSource",
        "DataValidation",
        "Date",
        "Day",
        "DateTime",
        "DBEngine",
        "Declare",
        "Delete",
        "DeleteThisFolder",
        "Delimited",
        "Dialog",
        "Down",
        "Drive",
        "Edit",
        "EditRecord",
        "Email",
        "EmptyFolder",
        "Enable",
        "EnterProductKey",
        "Error",
        "Excel",
        "Export",
        "Field",
        "File",
        "FilePath",
        "SelectFile",
        "FileClose",
        "FileOpen",
        "FileProperties",
        "FileSaveAsExcel97_2003",
        "FileSaveAsExcelOpenDocumentSpreadsheet",
        "FileSaveAsExcelXlsb",
        "FileSaveAsExcelXlsx",
        "FileSaveAsExcelXlsxMacro",
        "Filter",
        "FilterClear",
        "Filters",
        "Find",
        "FindNext",
        "Folder",
        "SelectFolder",
        "Font",
        "FontColor",
        "FontSize",
        "ForEach",
        "Form",
        "Format",
        "FormControlLabel",
        "Formula",
        "Forum",
        "Function",
        "Glossary",
        "Gradient",
        "GroupBox",
        "GroupBy",
        "Height",
        "Help",
        "HelpGettingStarted",
        "Hourglass",
        "Hyperlink",
        "IconSelectLasso",
        "IconSet",
        "If",
        "Image",
        "Import",
        "Index",
        "Info",
        "Integer",
        "IntelliSense",
        "Intersection",
        "Italic",
        "JoinArray",
        "LassoSelect",
        "LegendFields",
        "Legend",
        "License",
        "Lightning",
        "Line",
        "List",
        "ListBox",
        "Lock",
        "Macro",
        "ManageFragments",
        "Methods",
        "Module",
        "Month",
        "MoveThisFolder",
        "MoveToFolder",
        "Move",
        "MultipleSelect",
        "Name",
        "Network",
        "NewFolder",
        "Null",
        "Numbering",
        "NavigationControl",
        "OLEObject",
        "Object",
        "Other",
        "Outlook",
        "Outline",
        "Page",
        "PaperSize",
        "Parameter",
        "Password",
        "Paste",
        "Person",
        "PivotTable",
        "Print",
        "PrintAsHtml",
        "PrintPreview",
        "Properties",
        "Property",
        "Publish",
        "PlotArea",
        "Query",
        "RadioButton",
        "Range",
        "ReadOnly",
        "Records",
        "Rectangle",
        "RecycleBin",
        "Reference",
        "Refresh",
        "Relation",
        "Rename",
        "Report",
        "Risks",
        "Row",
        "Save",
        "Screen",
        "ScrollBar",
        "Search",
        "SelectAll",
        "Select",
        "SelectSheet",
        "SelectCase",
        "Set",
        "Settings",
        "Series",
        "Shadow",
        "Shape",
        "Sheet",
        "SheetDelete",
        "SheetInsert",
        "SheetProtect",
        "Single",
        "SizeToFit",
        "Slicer",
        "Sort",
        "SortClear",
        "SortDown",
        "SortFilter",
        "SparklineGroup",
        "Sound",
        "Speech",
        "Spelling",
        "SplitArray",
        "Spinner",
        "Sql",
        "Strikethrough",
        "String",
        "Sum",
        "Sub",
        "SubForm",
        "Superscript",
        "Subscript",
        "",
        "StandardDeviation",
        "Style",
        "TabControl",
        "Table",
        "TabStrip",
        "TextBox",
        "TextFile",
        "TextFrame",
        "Theme",
        "ThemeColors",
        "Time",
        "Timeline",
        "Title",
        "ToggleButton",
        "Toolbar",
        "Tools",
        "Totals",
        "Tutorial",
        "Underline",
        "Union",
        "Up",
        "UpOneLevel",
        "Value",
        "Variable",
        "Variant",
        "VbaProject",
        "ViewsLayoutView",
        "Visible",
        "Warning",
        "Watch",
        "Web",
        "Week",
        "WhatIfAnalysis",
        "While",
        "Width",
        "Window",
        "Word",
        "Workbook",
        "Wrap",
        "XPath",
        "Xml",
        "Year",
        "Zoom"
    }

    ''' <summary>
    ''' Fallback searched in list order by substring, and the first entry contained in the name
    ''' wins. Longer names must therefore stay ahead of their prefixes, as "AddRecord", "Address"
    ''' and "AddIn" sit before "Add", and "FindNext" before "Next" and "Find". Moving an entry can
    ''' change which icon a caption gets.
    ''' </summary>
    Private lstIconLooseList As List(Of String) = New List(Of String) From {
        "Reference",
        "AddRecord",
        "Address",
        "AddIn",
        "Add",
        "Array",
        "Axis",
        "Run",
        "Execute",
        "Calculation",
        "Clear",
        "Remove",
        "Move",
        "Close",
        "Protect",
        "Collection",
        "ThemeColors",
        "FontColor",
        "Color",
        "Count",
        "Zoom",
        "Comment",
        "Copy",
        "Wrap",
        "Currency",
        "Index",
        "Refresh",
        "Rename",
        "Enable",
        "Date",
        "Delete",
        "Import",
        "Publish",
        "Email",
        "Error",
        "Export",
        "Padding",
        "Numbering",
        "Print",
        "Test",
        "Save",
        "Select",
        "Search",
        "Sort",
        "Previous",
        "FindNext",
        "Next",
        "Shadow",
        "OrderBy",
        "Loop",
        "Filter",
        "Find",
        "FontSize",
        "Font",
        "Formula",
        "Function",
        "Focus",
        "Visible",
        "Theme",
        "Title",
        "Totals",
        "Gradient",
        "Height",
        "Help",
        "Hyperlink",
        "Image",
        "Info",
        "Italic",
        "Bevel",
        "Bold",
        "Line",
        "Lock",
        "Legend",
        "Series",
        "Border",
        "Network",
        "Outline",
        "Container",
        "Parameter",
        "Format",
        "PageBreak",
        "Property",
        "Column",
        "Row",
        "Settings",
        "Shadow",
        "Dialog",
        "Drive",
        "Sound",
        "Spelling",
        "Sql",
        "StatusBar",
        "Style",
        "User",
        "Cell",
        "Chart",
        "Pivot",
        "Range",
        "Tutorial",
        "Timeline",
        "Time",
        "Toolbar",
        "Validation",
        "Options",
        "Option",
        "Datasheet",
        "DesignMode",
        "Report",
        "Field",
        "Properties",
        "Value",
        "Slicer",
        "Watch",
        "Warning",
        "Web",
        "Width",
        "Window",
        "Workbook",
        "Sheet",
        "Worksheet",
        "Xml",
        "XML",
        "OLEObject",
        "File",
        "Macro",
        "Quer",
        "Module",
        "StoredP",
        "Object",
        "Command",
        "Class",
        "Picture",
        "Data",
        "Application",
        "AccessProject"
    }
#End Region

#Region "Files and Images"
    ''' <summary>
    ''' Caches whether the PNG for a name exists: True for found, False for missing. A name is
    ''' probed on disk only once, so a file added later is not noticed while the process runs.
    ''' </summary>
    Private ExistingFiles As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Caches the loaded Image per name, storing Nothing for a missing file. Every caller gets the
    ''' same Image instance back for a name, so disposing it would affect later lookups.
    ''' </summary>
    Private ExistingImages As New Dictionary(Of String, Image)

    ''' <summary>
    ''' Builds the full path as AppPath\icons\&lt;name&gt;.png without touching the disk; the ".png"
    ''' extension is always appended to the name.
    ''' </summary>
    Private Function IconFileFromName(IconName As String) As String
        Dim strFolder As String = IO.Path.Combine(AppSettings.AppPath(), DefaultIconsFolderName)
        IconFileFromName = IO.Path.Combine(strFolder, IconName & ".png")
    End Function

    ''' <summary>
    ''' Returns the icon's path only when the file exists, otherwise Nothing, and consults
    ''' ExistingFiles so the disk is checked once per name.
    ''' </summary>
    Private Function IconFile(IconName As String) As String
        Dim f As String = Nothing
        ' VB string comparison with <> treats Nothing as an empty string, so both Nothing and ""
        ' skip the lookup and yield Nothing without adding a cache entry.
        If IconName <> Nothing Then
            If ExistingFiles.ContainsKey(IconName) Then
                If ExistingFiles(IconName) Then
                    f = IconFileFromName(IconName)
                Else
                    f = Nothing
                End If
            Else
                ' First request for this name: probe the disk, then remember the result so later
                ' calls answer from the dictionary.
                f = IconFileFromName(IconName)
                Dim exists As Boolean = File.Exists(f)
                ExistingFiles.Add(IconName, exists)
                If Not exists Then f = Nothing
            End If
        End If
        IconFile = f
    End Function

    ''' <summary>
    ''' Returns the cached or freshly loaded image for a name, or Nothing when no file exists. This
    ''' is the only loader Icon uses, and it reads from ExistingImages rather than ExistingFiles.
    ''' </summary>
    Private Function IconImage(IconName As String) As Image
        Dim img As Image = Nothing
        ' As in IconFile, Nothing and "" both skip the lookup and return Nothing uncached.
        If IconName <> Nothing Then
            ' A cached Nothing marks a name already known to be missing, so the file is not probed
            ' again.
            If ExistingImages.ContainsKey(IconName) Then
                If ExistingImages(IconName) IsNot Nothing Then
                    img = ExistingImages(IconName)
                Else
                    img = Nothing
                End If
            Else
                Dim f As String = IconFileFromName(IconName)
                Dim exists As Boolean = File.Exists(f)
                ' The image is loaded only when the file exists. The Nothing from a missing file
                ' is still added below, so the miss is remembered.
                If exists Then img = Image.FromFile(f)
                ExistingImages.Add(IconName, img)
            End If
        End If
        IconImage = img
    End Function

    ''' <summary>
    ''' Backing field for the folder name, filled on first read of DefaultIconsFolderName.
    ''' </summary>
    Private _DefaultIconsFolderName As String
    Private ReadOnly Property DefaultIconsFolderName As String
        Get
            ' Nothing and "" both compare equal to Nothing here, so an empty value is also
            ' replaced with "icons".
            If _DefaultIconsFolderName = Nothing Then
                _DefaultIconsFolderName = "icons"
            End If
            DefaultIconsFolderName = _DefaultIconsFolderName
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Maps alternative names such as VBA keywords, SQL words, collection plurals and Access/Excel
    ''' object names onto the name of the icon to use. Icon calls it twice: once on the cleaned
    ''' caption, and again on a loose-list match when that match differs from the name. For example
    ''' "Run" becomes "Sub" and "Worksheets" becomes "Sheet". Select Case takes the first Case that
    ''' matches, so a name listed under two Cases resolves to the earlier one. Some targets, such as
    ''' "ChartGridlines" or "GoToNextRecord", are not in the strict list; they are returned as they
    ''' are and later used directly as file names.
    ''' </summary>
    Private Function Synonym2MainEntry(ByVal Name As String) As String
        Select Case Name
            Case "Item"
                Return "Declare"
            Case "Eval", "Nz", "StringFromGUID"
                Return "Function"
            Case "Remove", "Kill", "DELETE"
                Return "Delete"
            Case "Loop"
                Return "ForEach"
            Case "Columns"
                Return "Column"
            Case "Rows"
                Return "Row"
            Case "INSERT"
                Return "Add"
            Case "UNION"
                Return "Union"
            Case "Exit", "Quit"
                Return "Close"
            Case "Convert"
                Return "Conversion"
            Case "AddIns"
                Return "AddIn"
            Case "DataTable"
                Return "ChartDataTable"
            Case "Interior"
                Return "CellFormat"
            Case "Cells"
                Return "Cell"
            Case "Gridlines"
                Return "ChartGridlines"
            Case "Worksheet", "Worksheets"
                Return "Sheet"
            Case "ChartObject"
                Return "Chart"
            Case "AccessObject"
                Return "Object"
            Case "AccessProject"
                Return "Access"
            Case "CommandButton"
                Return "Button"
            Case "OrderBy", "Ascending"
                Return "Sort"
            Case "Descending"
                Return "SortDown"
            Case "CurrentView"
                Return "AccessDatasheet"
            Case "Show"
                Return "Visible"
            Case "ErrorBars"
                Return "ChartErrorBars"
            Case "Document", "PageSetup"
                Return "File"
            Case "Path"
                Return "FilePath"
            Case "Constants"
                Return "Constant"
            Case "CommandBars"
                Return "Toolbar"
            Case "Intersect"
                Return "Intersection"
            Case "User"
                Return "Person"
            Case "Floor"
                Return "ChartFloor"
            Case "Option", "Options"
                Return "Properties"
            Case "Wall", "Walls"
                Return "ChartWall"
            Case "Mail", "Mailer"
                Return "Email"
            Case "Protect"
                Return "Lock"
            Case "Label", "Labels", "Address"
                Return "Name"
            Case "ListObject", "CustomList"
                Return "List"
            Case "Duration"
                Return "Time"
            Case "QueryTable", "Quer", "StoredP", "AllViews"
                Return "Query"
            Case "Erase"
                Return "Clear"
            Case "QuickAnalysis", "Research", "Scenario"
                Return "WhatIfAnalysis"
            Case "SlicerCache"
                Return "Slicer"
            Case "ScrollBars"
                Return "ScrollBar"
            Case "TintAndShade", "ThemeColor"
                Return "ThemeColors"
            Case "Sparkline", "SparklineGroups"
                Return "SparklineGroup"
            Case "Text", "Tag", "Description"
                Return "Value"
            Case "Number", "Numeric", "RecordNumber"
                Return "Integer"
            Case "TextFrame2"
                Return "TextFrame"
            Case "Validation"
                Return "DataValidation"
            Case "Calculate", "Calculation"
                Return "Calculator"
            Case "Control"
                Return "Button"
            Case "OptionGroup"
                Return "GroupBox"
            Case "OptionButton"
                Return "RadioButton"
            Case "Execute", "Command", "Run", "Apply", "SysCmd"
                Return "Sub"
            Case "SQL"
                Return "Sql"
            Case "Parameter"
                Return "QueryParameters"
            Case "Forms"
                Return "Form"
            Case "Tables", "TableDef"
                Return "Table"
            Case "GROUPBY"
                Return "GroupBy"
            Case "WhereCondition", "BuildCriteria"
                Return "Filter"
            Case "Requery"
                Return "Refresh"
            Case "Recordset", "OpenRecordset"
                Return "Records"
            Case "Relation"
                Return "DatabaseRelationships"
            Case "Data", "CodeData", "CodeProject", "CurrentData", "CurrentProject", "CodeDb", "CurrentDb", "RowSource", "RowSourceType"
                Return "DataSource"
            Case "ControlSource"
                Return "Field"
            Case "TempVar", "TempVars", "ReturnVar", "Variance", "ReturnVars"
                Return "Variable"
            Case "First"
                Return "GoToFirstRecord"
            Case "Last"
                Return "GoToLastRecord"
            Case "Next", "Forward", "GoToRecord"
                Return "GoToNextRecord"
            Case "Previous", "Back"
                Return "GoToPreviousRecord"
            Case "Sum"
                Return "Totals"
            Case "Maximum", "Previous", "UBound"
                Return "Up"
            Case "Minimum", "Next", "LBound"
                Return "Down"
            Case "Open", "Activate"
                Return "Window"
            Case "Focus", "MousePointer", "Active"
                Return "Select"
            Case "Beep"
                Return "Sound"
            Case "Picture"
                Return "Image"
            Case "PaperBin"
                Return "RecycleBin"
            Case "ControlTipText", "AutoLabel"
                Return "ControlTitle"
            Case "Padding"
                Return "ControlPaddingMedium"
            Case "Version"
                Return "Single"
            Case "TripleState"
                Return "123"
            Case "XML"
                Return "Xml"
            Case "Test"
                Return "IsQm"
            Case "Duplicate"
                Return "Copy"
            Case "Blanks"
                Return "Null"
            ' Any name without a synonym passes through unchanged, so the function never returns
            ' Nothing for a non-null input.
            Case Else
                Return Name
        End Select
    End Function

    ''' <summary>
    ''' Resolves the icon for a control. A non-empty AttributeIcon is used verbatim as the file
    ''' name, with no synonym or list processing. Otherwise the name is derived from Caption, so
    ''' Caption must not be Nothing in that case, or the Replace call fails. Returns Nothing when no
    ''' matching PNG exists.
    ''' </summary>
    Public Function Icon(AttributeIcon As String, Caption As String) As Image
        Dim bIsAttribute As Boolean = False
        Dim IconName As String
        If String.IsNullOrEmpty(AttributeIcon) Then
            ' Removes the accelerator marker and spaces so a caption like "&Save As" becomes
            ' "SaveAs" before matching.
            IconName = Caption.Replace("&", "").Replace(" ", "")
        Else
            IconName = AttributeIcon
            bIsAttribute = True
        End If

        ' Only caption-derived names are normalised. An attribute is trusted to name the file
        ' exactly, so bIsAttribute bypasses this block.
        If Not bIsAttribute Then
            IconName = Synonym2MainEntry(IconName)
            ' Example with the caption "Run Macro" gives "RunMacro": there is no synonym, and it
            ' is not in the strict list. The loose scan finds "Run" as the first contained entry,
            ' because "Add", "Array" and "Axis" do not occur in it. "Run" is then mapped to "Sub",
            ' so Sub.png is loaded.
            If Not lstIconStrictList.Contains(IconName) Then
                ' Example with "SaveAs": no loose entry before "Save" occurs in it, so the match
                ' is "Save". That is already a main entry and maps to itself.
                Dim looseName As String = NameMatchLooseList(IconName)
                ' When the match equals the whole name, for example "Axis", the name is kept as is
                ' and the second synonym pass is skipped. With no match at all, the synonym-mapped
                ' name from above is used unchanged.
                If looseName IsNot Nothing AndAlso looseName <> IconName Then
                    IconName = Synonym2MainEntry(looseName)
                End If
            End If
        End If

        ' The final name, whatever its source, is looked up through the image cache, so repeated
        ' captions cost one dictionary hit after the first call.
        Icon = IconImage(IconName)
    End Function

    ''' <summary>
    ''' Returns the first loose-list entry that occurs anywhere inside Name, comparing
    ''' case-sensitively because String.Contains is ordinal. Returns Nothing if none occurs, and
    ''' Name must not be Nothing.
    ''' </summary>
    Private Function NameMatchLooseList(ByVal Name As String) As String
        For Each n As String In lstIconLooseList
            ' Substring rather than prefix matching lets an entry match in the middle of a name,
            ' so "DoRefreshAll" yields "Refresh", unless an earlier entry such as "Reference"
            ' occurs in the name first.
            If Name.Contains(n) Then
                Return n
            End If
        Next
        Return Nothing
    End Function

End Module
End Namespace
