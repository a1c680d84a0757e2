' Part of the Visual Studio stand-in (see Devenv.vb): the IDE's automation object (DTE), its
' windows, documents opened on the real files, text points that read their lines, project items,
' commands, command bars and add-ins. What it does for the add-in is reported on standard output.
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars

Public Class IdeModel
    Inherits DteModel
    Public Version As String
    Public Name As String = "Microsoft Visual Studio"
    Public FullName As String = "C:\Program Files\Microsoft Visual Studio 8\Common7\IDE\devenv.exe"
    Public Edition As String = "Professional"
    Public DisplayMode As vsDisplay = vsDisplay.vsDisplayMDITabs
    Public Solution As SolutionModel
    Public ReadOnly Windows As New ModelCollection(GetType(Windows))
    Public ReadOnly MainWindow As WindowModel
    Public ActiveWindow As WindowModel
    Public ReadOnly AddIns As New ModelCollection(GetType(AddIns))
    Public ReadOnly Commands As New CommandsModel()
    Public ReadOnly CommandBars As New CommandBarsModel()
    ''' <summary>Files reported as changed and not saved.</summary>
    Public ReadOnly Unsaved As New List(Of String)
    Private ReadOnly Pages As New Dictionary(Of String, PropertiesModel)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property RegistryRoot As String
        Get
            Return "Software\Microsoft\VisualStudio\" & Version
        End Get
    End Property

    Public Sub New(ByVal Version As String)
        MyBase.New(GetType(DTE), GetType(DTE2))
        Me.Version = Version
        MainWindow = New WindowModel(Me, "Microsoft Visual Studio", "MainWindow", vsWindowType.vsWindowTypeMainWindow)
        ActiveWindow = MainWindow
        For Each Caption In {"ソリューション エクスプローラ", "プロパティ", "ツールボックス", "タスク一覧"}
            Windows.Items.Add(New WindowModel(Me, Caption, "Tool", vsWindowType.vsWindowTypeToolWindow))
        Next
        Page("TextEditor", "Basic", "TabSize", 4, "IndentSize", 4, "InsertTabs", False)
        Page("TextEditor", "General", "VerticalScrollBar", True)
        Page("TextEditor", "PlainText", "TabSize", 4)
        Page("Environment", "General", "WindowMenuContainsNItems", 10, "MRUListContainsNItems", 4)
        Page("Environment", "WebBrowser", "HomePage", "about:blank", "SearchPage", "about:blank", "ViewSourceExternalProgram", "")
        Page("Environment", "TaskList", "ConfirmTaskDeletion", True)
        Page("Environment", "Documents", "ReuseSavedActiveDocWindow", False)
        Page("Environment", "ProjectsAndSolution", "ProjectsLocation", "C:\Projects")
        Page("Environment", "Help", "PreferredLanguage", "Japanese")
        Page("FontsAndColors", "TextEditor", "FontFamily", "MS Gothic")
    End Sub

    Private Sub Page(ByVal Category As String, ByVal Name As String, ParamArray Values() As Object)
        Dim Props As New PropertiesModel()
        For i = 0 To Values.Length - 1 Step 2
            Props.Add(Values(i), Values(i + 1))
        Next
        Pages(Category & "/" & Name) = Props
    End Sub

    ''' <summary>DTE.Properties(Category, Page): an options page; an unknown page throws.</summary>
    Public Function Properties(ByVal Category As String, ByVal PageName As String) As Object
        Return Pages(Category & "/" & PageName)
    End Function

    Public Shared Sub Report(ByVal Text As String)
        Console.WriteLine("devenv: " & Text)
    End Sub

    ''' <summary>The view commands that the add-in runs on the active document.</summary>
    Public Sub ExecuteCommand(ByVal CommandName As String, Optional ByVal CommandArgs As String = "")
        Dim Item = ActiveWindow.ProjectItem
        Report("command " & CommandName)
        ' Only these three view commands are carried out, and CommandArgs is ignored. The IDE's
        ' DTE.ExecuteCommand runs any available command, so every other name throws here even
        ' where the IDE would run it.
        Select Case CommandName
            Case "View.ViewCode"
                Item.Open(Constants.vsViewKindCode)
            Case "View.ViewDesigner"
                Item.OpenWindow(" [デザイン]").Activate()
            Case "View.ViewMarkup"
                Item.OpenWindow(" [ソース]").Activate()
            Case Else
                Throw New Runtime.InteropServices.COMException("Command """ & CommandName & """ is not available.")
        End Select
    End Sub
End Class

Public Class WindowModel
    Inherits DteModel
    Private ReadOnly Ide As IdeModel
    Public Caption As String
    Public Kind As String
    Public Type As vsWindowType
    Public Visible As Boolean = True
    Public Document As DocumentModel
    Public ProjectItem As ProjectItemModel
    Private State As vsWindowState = vsWindowState.vsWindowStateNormal

    Public Sub New(ByVal Ide As IdeModel, ByVal Caption As String, ByVal Kind As String, ByVal Type As vsWindowType)
        MyBase.New(GetType(Window))
        Me.Ide = Ide
        Me.Caption = Caption
        Me.Kind = Kind
        Me.Type = Type
    End Sub

    Public Property WindowState As vsWindowState
        Get
            Return State
        End Get
        Set(ByVal Value As vsWindowState)
            State = Value
            IdeModel.Report("window """ & Caption & """ " & Value.ToString())
        End Set
    End Property

    Public Sub Activate()
        Visible = True
        Ide.ActiveWindow = Me
        If Not Ide.Windows.Items.Contains(Me) Then Ide.Windows.Items.Add(Me)
        IdeModel.Report("activated """ & Caption & """")
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As vsSaveChanges = vsSaveChanges.vsSaveChangesNo)
        ' SaveChanges is ignored and nothing is written to disk, whereas the IDE saves the
        ' document when it is passed vsSaveChangesYes.
        Visible = False
        If Kind = "Document" Then Ide.Windows.Items.Remove(Me)
        If Ide.ActiveWindow Is Me Then Ide.ActiveWindow = Ide.MainWindow
        IdeModel.Report("closed """ & Caption & """")
    End Sub
End Class

Public Class ProjectItemModel
    Inherits DteModel
    Private ReadOnly Project As ProjectModel
    Friend ReadOnly UnixPath As String
    Public Name As String
    Public ReadOnly ProjectItems As New ModelCollection(GetType(ProjectItems))
    Public ReadOnly Properties As New PropertiesModel()
    Public Collection As ModelCollection
    Public Document As DocumentModel
    Public SubProject As Object = Nothing
    Private CodeModel As FileCodeModelModel

    Public Sub New(ByVal Project As ProjectModel, ByVal UnixPath As String, ByVal Collection As ModelCollection)
        MyBase.New(GetType(ProjectItem))
        Me.Project = Project
        Me.UnixPath = UnixPath
        Me.Collection = Collection
        ProjectItems.Parent = Me
        Name = Path.GetFileName(UnixPath.TrimEnd("/"c))
        Properties.Add("FileName", Name)
        Properties.Add("FullPath", Win(UnixPath))
        Properties.Add("LocalPath", Win(UnixPath))
        Properties.Add("URL", "file:///" & Win(UnixPath))
        If Not UnixPath.EndsWith("/") Then
            Properties.Add("Extension", Path.GetExtension(UnixPath))
            Properties.Add("Filesize", If(File.Exists(UnixPath), New FileInfo(UnixPath).Length, 0))
            SetFileProperties("", "", "", False)
        End If
    End Sub

    Public Sub SetFileProperties(ByVal SubType As String, ByVal CustomTool As String, ByVal CustomToolOutput As String, ByVal IsDependentFile As Boolean)
        Properties.Add("SubType", SubType)
        Properties.Add("CustomTool", CustomTool)
        Properties.Add("CustomToolOutput", CustomToolOutput)
        Properties.Add("CustomToolNamespace", "")
        Properties.Add("IsDependentFile", IsDependentFile)
    End Sub

    Public ReadOnly Property ContainingProject As Object
        Get
            Return Project
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return Project.Ide.Unsaved.Any(Function(f) String.Equals(Path.GetFullPath(f), UnixPath, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Public ReadOnly Property FileCount As Short
        Get
            Return 1
        End Get
    End Property

    ''' <summary>Built with Roslyn from the real source of a Visual Basic or C# file.</summary>
    Public ReadOnly Property FileCodeModel As Object
        Get
            If CodeModel Is Nothing AndAlso (UnixPath.EndsWith(".vb", StringComparison.OrdinalIgnoreCase) Or UnixPath.EndsWith(".cs", StringComparison.OrdinalIgnoreCase)) Then
                CodeModel = New FileCodeModelModel(Me, Project)
            End If
            Return CodeModel
        End Get
    End Property

    ''' <summary>Opens the file in a document window (the code view) and returns that window.</summary>
    Public Function Open(Optional ByVal ViewKind As String = Constants.vsViewKindPrimary) As Object
        ' ViewKind is ignored, and a later call returns the same code window. The IDE's
        ' ProjectItem.Open opens the view that ViewKind names, such as the designer instead of the
        ' code.
        If Document Is Nothing Then Document = New DocumentModel(Project.Ide, Me)
        Return Document.ActiveWindow
    End Function

    Friend Function OpenWindow(ByVal Suffix As String, Optional ByVal Doc As DocumentModel = Nothing) As WindowModel
        Dim w = New WindowModel(Project.Ide, Name & Suffix, "Document", vsWindowType.vsWindowTypeDocument)
        w.ProjectItem = Me
        w.Document = If(Doc, Document)
        Return w
    End Function
End Class

Public Class DocumentModel
    Inherits DteModel
    Private ReadOnly Ide As IdeModel
    Public ReadOnly ProjectItem As ProjectItemModel
    Public ReadOnly ActiveWindow As WindowModel
    Public ReadOnly Selection As TextSelectionModel
    Public ReadOnly Lines As String()

    Public Sub New(ByVal Ide As IdeModel, ByVal Item As ProjectItemModel)
        MyBase.New(GetType(Document))
        Me.Ide = Ide
        ProjectItem = Item
        Lines = Text.RegularExpressions.Regex.Split(File.ReadAllText(Item.UnixPath), "\r\n|\n|\r")
        Selection = New TextSelectionModel(Me)
        ActiveWindow = Item.OpenWindow("", Me)
        IdeModel.Report("opened " & Item.Name)
    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return Win(ProjectItem.UnixPath)
        End Get
    End Property

    Public Sub Close(Optional ByVal Save As vsSaveChanges = vsSaveChanges.vsSaveChangesPrompt)
        For Each w In Ide.Windows.Items.Cast(Of WindowModel).Where(Function(x) x.Document Is Me).ToList()
            w.Close()
        Next
        ProjectItem.Document = Nothing
    End Sub
End Class

Public Class TextSelectionModel
    Inherits DteModel
    Public ReadOnly Parent As DocumentModel

    Public Sub New(ByVal Parent As DocumentModel)
        MyBase.New(GetType(TextSelection))
        Me.Parent = Parent
    End Sub

    Public ReadOnly Property TopPoint As Object
        Get
            Return New EditPointModel(Parent, 1)
        End Get
    End Property
End Class

''' <summary>
''' A point at the start of a line of the document (TextPoint, and EditPoint once made so).
''' </summary>
Public Class EditPointModel
    Inherits DteModel
    Private ReadOnly Doc As DocumentModel
    Public Line As Integer

    Public Sub New(ByVal Doc As DocumentModel, ByVal Line As Integer)
        MyBase.New(GetType(EditPoint), GetType(TextPoint))
        Me.Doc = Doc
        Me.Line = Line
    End Sub

    Public ReadOnly Property LineLength As Integer
        Get
            Return Doc.Lines(Line - 1).Length
        End Get
    End Property

    Public ReadOnly Property Parent As Object
        Get
            Return New TextDocumentModel(Doc)
        End Get
    End Property

    Public Function CreateEditPoint() As Object
        Return New EditPointModel(Doc, Line)
    End Function

    Public Sub StartOfDocument()
        Line = 1
    End Sub

    Public Sub LineDown(Optional ByVal Count As Integer = 1)
        Line = Math.Min(Line + Count, Doc.Lines.Length)
    End Sub

    Public Function GetText(ByVal PointOrCount As Object) As String
        Dim Text = Doc.Lines(Line - 1)
        ' Reads only within the current line, clipped at its end. The IDE's EditPoint.GetText goes
        ' on into the following lines when the count runs past the line's end, and it also accepts
        ' a TextPoint, which CInt cannot convert here.
        Return Text.Substring(0, Math.Min(CInt(PointOrCount), Text.Length))
    End Function
End Class

Public Class TextDocumentModel
    Inherits DteModel
    Private ReadOnly Doc As DocumentModel

    Public Sub New(ByVal Doc As DocumentModel)
        MyBase.New(GetType(TextDocument))
        Me.Doc = Doc
    End Sub

    Public ReadOnly Property EndPoint As Object
        Get
            Return New EditPointModel(Doc, Doc.Lines.Length)
        End Get
    End Property
End Class

Public Class AddInModel
    Inherits DteModel
    Public Name As String
    Public ProgID As String
    Public Description As String
    Public Connected As Boolean

    Public Sub New(ByVal Name As String, ByVal ProgID As String, ByVal Description As String)
        MyBase.New(GetType(AddIn))
        Me.Name = Name
        Me.ProgID = ProgID
        Me.Description = Description
    End Sub
End Class

Public Class CommandsModel
    Inherits ModelCollection

    Public Sub New()
        MyBase.New(GetType(Commands2), GetType(Commands))
    End Sub

    ''' <summary>Adds the command "ProgID.Name" of the add-in that asks.</summary>
    Public Function AddNamedCommand2(ByVal AddInInstance As AddIn, ByVal Name As String, ByVal ButtonText As String, ByVal Tooltip As String, ByVal MSOButton As Boolean,
                                     Optional ByVal Bitmap As Object = Nothing, Optional ByRef ContextUIGUIDs As Object() = Nothing,
                                     Optional ByVal vsCommandStatusValue As Integer = 3, Optional ByVal CommandStyleFlags As Integer = 3,
                                     Optional ByVal ControlType As vsCommandControlType = vsCommandControlType.vsCommandControlTypeButton) As Object
        ' Bitmap, status, style flags and control type are ignored, and a second call with the
        ' same name adds a duplicate. The IDE throws when a command of that name already exists.
        Dim Command = New CommandModel(AddInInstance.ProgID & "." & Name, ButtonText)
        Items.Add(Command)
        IdeModel.Report("command " & Command.Name & " added (""" & ButtonText & """)")
        Return Command
    End Function
End Class

Public Class CommandModel
    Inherits DteModel
    Public Name As String
    Public ButtonText As String

    Public Sub New(ByVal Name As String, ByVal ButtonText As String)
        MyBase.New(GetType(Command))
        Me.Name = Name
        Me.ButtonText = ButtonText
    End Sub

    Public Function AddControl(ByVal Owner As Object, Optional ByVal Position As Integer = 1) As Object
        ' Nothing is put on any menu and Nothing is returned, whereas the IDE's Command.AddControl
        ' returns the CommandBarControl it created.
        IdeModel.Report("command " & Name & " put on the " & CType(Owner, CommandBar).Name & " menu")
        Return Nothing
    End Function
End Class

Public Class CommandBarsModel
    Inherits ModelCollection

    Public Sub New()
        MyBase.New(GetType(CommandBars))
        Dim MenuBar = New CommandBarModel("MenuBar")
        For Each Menu In {"File", "Edit", "View", "Tools", "Window", "Help"}
            MenuBar.Controls.Items.Add(New CommandBarPopupModel(Menu))
        Next
        Items.Add(MenuBar)
    End Sub
End Class

Public Class CommandBarModel
    Inherits DteModel
    Public Name As String
    Public ReadOnly Controls As New ModelCollection(GetType(CommandBarControls))

    Public Sub New(ByVal Name As String)
        MyBase.New(GetType(CommandBar))
        Me.Name = Name
    End Sub
End Class

Public Class CommandBarPopupModel
    Inherits DteModel
    Public Name As String
    Public Caption As String
    Public ReadOnly CommandBar As CommandBarModel

    Public Sub New(ByVal Name As String)
        MyBase.New(GetType(CommandBarPopup), GetType(CommandBarControl))
        Me.Name = Name
        Caption = Name
        CommandBar = New CommandBarModel(Name)
    End Sub
End Class
