' Part of the Visual Studio stand-in (see Devenv.vb): the solution and its projects, read from the
' real files on disk (.sln, .vbproj/.csproj in the MSBuild format, web site folders). Paths are
' handed to the add-in in the Windows form, with backslashes.
Imports EnvDTE

''' <summary>
''' Builds a model of a solution from its files on disk. The SolutionModel constructor reads the
''' .sln line by line and makes a ProjectModel for each Project line. A VWDPort line that follows a
''' web site's Project line sets that site's port. Each project file's MSBuild XML becomes
''' properties, configurations, references, imports and a tree of items, with dependent files moved
''' under their owners only after all items exist. These models imitate the EnvDTE and VSLangProj
''' types named in their constructors.
''' </summary>
Public Module Paths
    Public Function Win(ByVal UnixPath As String) As String
        Return UnixPath.Replace("/", "\")
    End Function

    Public Function Unix(ByVal WinPath As String) As String
        Return WinPath.Replace("\", "/")
    End Function
End Module

Public Class PropertyModel
    Inherits DteModel
    Public Name As String
    Public Value As Object

    Public Sub New(ByVal Name As String, ByVal Value As Object)
        MyBase.New(GetType([Property]))
        Me.Name = Name
        Me.Value = Value
    End Sub
End Class

Public Class PropertiesModel
    Inherits ModelCollection

    Public Sub New()
        MyBase.New(GetType(Properties))
    End Sub

    ''' <summary>Adds the property, or sets it where it is there already.</summary>
    Public Sub Add(ByVal Name As String, ByVal Value As Object)
        Items.RemoveAll(Function(p) CType(p, PropertyModel).Name = Name)
        Items.Add(New PropertyModel(Name, Value))
    End Sub
End Class

Public Class SolutionModel
    Inherits DteModel
    Public FullName As String
    Public FileName As String
    Public ReadOnly Projects As New ModelCollection(GetType(Projects))
    Public ReadOnly Properties As New PropertiesModel()

    Public ReadOnly Property Count As Integer
        Get
            Return Projects.Count
        End Get
    End Property

    ''' <summary>
    ''' Reads the .sln: each Project line names a project file (Visual Basic or C#) or a web site
    ''' folder, whose WebsiteProperties section gives its development server port.
    ''' </summary>
    Public Sub New(ByVal Ide As IdeModel, ByVal SlnPath As String)
        MyBase.New(GetType(Solution))
        SlnPath = Path.GetFullPath(SlnPath)
        FullName = Win(SlnPath)
        FileName = FullName
        Dim Dir = Path.GetDirectoryName(SlnPath)
        Dim Web As ProjectModel = Nothing
        For Each Line In File.ReadAllLines(SlnPath)
            Dim m = Text.RegularExpressions.Regex.Match(Line, "^Project\(""\{[^}]+\}""\) = ""([^""]*)"", ""([^""]*)""")
            If m.Success Then
                Dim ProjPath = Path.GetFullPath(Path.Combine(Dir, Unix(m.Groups(2).Value)))
                If Directory.Exists(ProjPath) Then
                    Web = New ProjectModel(Ide, ProjPath, True)
                    Projects.Items.Add(Web)
                Else
                    Web = Nothing
                    Projects.Items.Add(New ProjectModel(Ide, ProjPath, False))
                End If
            End If
            Dim Port = Text.RegularExpressions.Regex.Match(Line, "^\s*VWDPort\s*=\s*""(\d+)""")
            If Port.Success And Web IsNot Nothing Then Web.Properties.Add("VsWebServerPort", Port.Groups(1).Value)
        Next
        Properties.Add("Name", Path.GetFileNameWithoutExtension(SlnPath))
        Properties.Add("Path", FullName)
        If Projects.Count > 0 Then Properties.Add("StartupProject", Projects.Items(0).Name)
    End Sub
End Class

Public Class ProjectModel
    Inherits DteModel
    Public ReadOnly Ide As IdeModel
    Public Name As String
    Public FullName As String
    Public FileName As String
    Public ReadOnly ProjectItems As New ModelCollection(GetType(ProjectItems))
    Public ReadOnly Properties As New PropertiesModel()
    Public ConfigurationManager As ConfigurationManagerModel
    Friend VSProject As VSProjectModel
    Friend ReadOnly IsVB As Boolean
    Friend RootNamespace As String = ""

    Public ReadOnly Property [Object] As Object
        Get
            ' Visual Studio gives a web site's Project.Object as a VsWebSite.VSWebSite object, but
            ' this stub throws instead.
            If VSProject Is Nothing Then Throw New NotImplementedException("A web site has no VSProject")
            Return VSProject
        End Get
    End Property

    Public Sub New(ByVal Ide As IdeModel, ByVal ProjPath As String, ByVal WebSite As Boolean)
        MyBase.New(GetType(Project))
        Me.Ide = Ide
        ProjectItems.Parent = Me
        If WebSite Then
            ' A web site is its folder: Name, FullName and FileName are the folder's path.
            FullName = Win(ProjPath.TrimEnd("/"c) & "/")
            Name = FullName
            FileName = FullName
            IsVB = True
            Properties.Add("FullPath", FullName)
            Properties.Add("FileName", FullName)
            AddFolderFiles(ProjPath, ProjectItems)
        Else
            FullName = Win(ProjPath)
            FileName = FullName
            Name = Path.GetFileNameWithoutExtension(ProjPath)
            IsVB = ProjPath.EndsWith(".vbproj", StringComparison.OrdinalIgnoreCase)
            ReadProjectFile(ProjPath)
        End If
    End Sub

    ''' <summary>Every file and folder of a web site, the code-behind file beside its page.</summary>
    Private Sub AddFolderFiles(ByVal Dir As String, ByVal Items As ModelCollection)
        For Each d In Directory.GetDirectories(Dir).OrderBy(Function(x) x)
            If Path.GetFileName(d) = "bin" Then Continue For
            Dim Folder = New ProjectItemModel(Me, d & "/", Items)
            Items.Items.Add(Folder)
            AddFolderFiles(d, Folder.ProjectItems)
        Next
        For Each f In Directory.GetFiles(Dir).OrderBy(Function(x) x)
            Items.Items.Add(New ProjectItemModel(Me, f, Items))
        Next
    End Sub

    Private Shared Function Elements(ByVal Doc As XDocument, ByVal LocalName As String) As IEnumerable(Of XElement)
        Return Doc.Descendants().Where(Function(e) e.Name.LocalName = LocalName)
    End Function

    Private Shared Function Meta(ByVal Item As XElement, ByVal LocalName As String) As String
        Dim e = Item.Elements().FirstOrDefault(Function(x) x.Name.LocalName = LocalName)
        Return If(e Is Nothing, "", e.Value)
    End Function

    ''' <summary>
    ''' The project file in the MSBuild format: its properties, configurations, references,
    ''' imports, files (nested in their folders and under the file they depend on) and web
    ''' references.
    ''' </summary>
    Private Sub ReadProjectFile(ByVal ProjPath As String)
        Dim Doc = XDocument.Load(ProjPath)
        Dim Dir = Path.GetDirectoryName(ProjPath)
        Dim Main = Elements(Doc, "PropertyGroup").Where(Function(g) g.Attribute("Condition") Is Nothing)
        Dim Prop = Function(n As String) Main.SelectMany(Function(g) g.Elements()).Where(Function(e) e.Name.LocalName = n).Select(Function(e) e.Value).FirstOrDefault()
        Dim AssemblyName = If(Prop("AssemblyName"), Name)
        Dim OutputType = If(Prop("OutputType"), "Library")
        Dim Ext = If(OutputType = "Library", ".dll", ".exe")
        RootNamespace = If(Prop("RootNamespace"), "")

        Properties.Add("FileName", Path.GetFileName(ProjPath))
        Properties.Add("FullPath", Win(Dir & "/"))
        Properties.Add("LocalPath", Win(Dir & "/"))
        Properties.Add("URL", "file:///" & Win(ProjPath))
        Properties.Add("AssemblyName", AssemblyName)
        Properties.Add("RootNamespace", RootNamespace)
        Properties.Add("DefaultNamespace", RootNamespace)
        Properties.Add("OutputFileName", AssemblyName & Ext)
        Properties.Add("OutputType", Array.IndexOf({"WinExe", "Exe", "Library"}, OutputType))
        Properties.Add("StartupObject", If(Prop("StartupObject"), ""))
        If IsVB Then
            Properties.Add("OptionExplicit", If(Prop("OptionExplicit") = "Off", 0, 1))
            Properties.Add("OptionStrict", If(Prop("OptionStrict") = "On", 1, 0))
            Properties.Add("OptionCompare", If(Prop("OptionCompare") = "Text", 1, 0))
        End If

        ConfigurationManager = New ConfigurationManagerModel()
        For Each g In Elements(Doc, "PropertyGroup").Where(Function(x) x.Attribute("Condition") IsNot Nothing)
            Dim m = Text.RegularExpressions.Regex.Match(g.Attribute("Condition").Value, "==\s*'([^|']+)\|([^']+)'")
            If Not m.Success Then Continue For
            ' Only the part before the bar becomes the name, so the platform is dropped. Unlike
            ' EnvDTE's Configuration, this model has no PlatformName.
            Dim Config = New ConfigurationModel(m.Groups(1).Value)
            For Each e In g.Elements()
                Config.Properties.Add(e.Name.LocalName, e.Value)
            Next
            Dim OutFile = Path.Combine(Dir, Unix(Meta(g, "OutputPath")), AssemblyName & Ext)
            Config.OutputGroups.Items.Add(New OutputGroupModel("Built", "Primary Output", {Win(OutFile)}))
            ConfigurationManager.Items.Add(Config)
        Next

        VSProject = New VSProjectModel(Me)
        ' Only Reference items are read, so project references are not listed, unlike VSLangProj's
        ' References collection, which includes them.
        For Each r In Elements(Doc, "Reference")
            VSProject.References.Items.Add(New ReferenceModel(r.Attribute("Include").Value, Meta(r, "HintPath")))
        Next
        For Each i In Elements(Doc, "Import").Where(Function(x) x.Attribute("Include") IsNot Nothing)
            VSProject.Imports.Items.Add(i.Attribute("Include").Value)
        Next

        Dim WebFolder = Elements(Doc, "WebReferences").Select(Function(x) x.Attribute("Include").Value.TrimEnd("\"c)).FirstOrDefault()
        ' Files that depend on another go under it once all files are there.
        Dim Dependents As New List(Of KeyValuePair(Of ProjectItemModel, String))
        For Each Kind In {"Compile", "None", "Content", "EmbeddedResource", "Folder"}
            For Each e In Elements(Doc, Kind)
                Dim Include = e.Attribute("Include").Value.TrimEnd("\"c)
                If Kind = "Folder" Then
                    FolderItems(Dir, Include & "\x")
                    Continue For
                End If
                Dim Parent = FolderItems(Dir, Include)
                Dim Depends = Meta(e, "DependentUpon")
                Dim Item = New ProjectItemModel(Me, Path.Combine(Dir, Unix(Include)), Parent)
                Item.SetFileProperties(Meta(e, "SubType"), Meta(e, "Generator"), Meta(e, "LastGenOutput"), Depends <> "")
                Parent.Items.Add(Item)
                If Depends <> "" Then Dependents.Add(New KeyValuePair(Of ProjectItemModel, String)(Item, Depends))
            Next
        Next
        For Each d In Dependents
            Dim Owner = d.Key.Collection.Items.Cast(Of ProjectItemModel).FirstOrDefault(Function(x) x.Name = d.Value)
            If Owner Is Nothing Then Continue For
            d.Key.Collection.Items.Remove(d.Key)
            Owner.ProjectItems.Items.Add(d.Key)
            d.Key.Collection = Owner.ProjectItems
        Next
        If WebFolder IsNot Nothing Then
            VSProject.WebReferencesFolder = FolderItems(Dir, WebFolder & "\x").Parent
            For Each u In Elements(Doc, "WebReferenceUrl")
                Dim RefFolder As ProjectItemModel = FolderItems(Dir, Meta(u, "RelPath").TrimEnd("\"c) & "\x").Parent
                RefFolder.Properties.Add("WebReference", u.Attribute("Include").Value)
                RefFolder.Properties.Add("URL", Meta(u, "UpdateFromURL"))
                RefFolder.Properties.Add("UrlBehavior", If(Meta(u, "UrlBehavior") = "Dynamic", 1, 0))
                RefFolder.Properties.Add("DefaultNamespace", RootNamespace)
            Next
        End If
    End Sub

    ''' <summary>The items of the folder that holds Include, its folders made as needed.</summary>
    Private Function FolderItems(ByVal Dir As String, ByVal Include As String) As ModelCollection
        Dim Items = ProjectItems
        Dim Parts = Include.Split("\"c)
        For i = 0 To Parts.Length - 2
            Dim Part = Parts(i)
            Dim Folder = Items.Items.Cast(Of ProjectItemModel).FirstOrDefault(Function(x) x.Name = Part)
            If Folder Is Nothing Then
                Folder = New ProjectItemModel(Me, Path.Combine(Dir, Unix(String.Join("\", Parts.Take(i + 1)))) & "/", Items)
                Items.Items.Add(Folder)
            End If
            Items = Folder.ProjectItems
        Next
        Return Items
    End Function
End Class

Public Class VSProjectModel
    Inherits DteModel
    Public ReadOnly Project As ProjectModel
    Public ReadOnly References As New ModelCollection(GetType(VSLangProj.References))
    Public ReadOnly [Imports] As New ModelCollection(GetType(VSLangProj.Imports))
    Public WebReferencesFolder As ProjectItemModel

    Public Sub New(ByVal Project As ProjectModel)
        MyBase.New(GetType(VSLangProj.VSProject))
        Me.Project = Project
    End Sub
End Class

Public Class ReferenceModel
    Inherits DteModel
    Public Name As String
    Public Version As String
    Public Path As String
    Public Description As String
    Public Type As VSLangProj.prjReferenceType = VSLangProj.prjReferenceType.prjReferenceTypeAssembly
    ''' <summary>
    ''' BuildNumber stays 0 whatever the version, unlike VSLangProj's Reference, which gives the
    ''' build part of the version.
    ''' </summary>
    Public BuildNumber As Integer
    Public StrongName As Boolean

    ''' <summary>"System.Xml, Version=2.0.0.0, ..." gives System.Xml and 2.0.0.0.</summary>
    Public Sub New(ByVal Include As String, ByVal HintPath As String)
        MyBase.New(GetType(VSLangProj.Reference))
        Dim Parts = Include.Split(","c).Select(Function(x) x.Trim()).ToArray()
        Name = Parts(0)
        Version = If(Parts.Where(Function(x) x.StartsWith("Version=")).Select(Function(x) x.Substring(8)).FirstOrDefault(), "")
        StrongName = Parts.Any(Function(x) x.StartsWith("PublicKeyToken=") And Not x.EndsWith("null"))
        Path = Win(HintPath)
        Description = Name
    End Sub
End Class

Public Class ConfigurationManagerModel
    Inherits ModelCollection

    Public Sub New()
        MyBase.New(GetType(ConfigurationManager))
    End Sub

    Public ReadOnly Property ActiveConfiguration As Object
        Get
            ' This returns the first configuration read from the project file, not the one
            ' selected in the IDE as EnvDTE's ActiveConfiguration does.
            Return Items(0)
        End Get
    End Property
End Class

Public Class ConfigurationModel
    Inherits DteModel
    Public ConfigurationName As String
    Public ReadOnly Properties As New PropertiesModel()
    Public ReadOnly OutputGroups As New ModelCollection(GetType(OutputGroups))

    Public Sub New(ByVal ConfigurationName As String)
        MyBase.New(GetType(Configuration))
        Me.ConfigurationName = ConfigurationName
    End Sub
End Class

Public Class OutputGroupModel
    Inherits DteModel
    Public CanonicalName As String
    Public DisplayName As String
    Public Description As String
    Public FileNames As Object()
    Public FileURLs As Object()

    Public ReadOnly Property FileCount As Integer
        Get
            Return FileNames.Length
        End Get
    End Property

    Public Sub New(ByVal CanonicalName As String, ByVal DisplayName As String, ByVal Files As String())
        MyBase.New(GetType(OutputGroup))
        Me.CanonicalName = CanonicalName
        Me.DisplayName = DisplayName
        Description = DisplayName
        FileNames = Files.Select(Function(f) CObj(Path.GetFileName(Unix(f)))).ToArray()
        FileURLs = Files.Select(Function(f) CObj("file:///" & f)).ToArray()
    End Sub
End Class
