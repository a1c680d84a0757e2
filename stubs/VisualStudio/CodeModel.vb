' Part of the Visual Studio stand-in (see Devenv.vb): a file's code model, built with Roslyn from
' the real source, so that every line number, name, access, type and doc comment comes from the
' input. One element for each declared name of a field.
Imports EnvDTE
Imports Microsoft.CodeAnalysis
Imports VBS = Microsoft.CodeAnalysis.VisualBasic.Syntax
Imports CSS = Microsoft.CodeAnalysis.CSharp.Syntax

Public Class FileCodeModelModel
    Inherits DteModel
    Public ReadOnly CodeElements As New ModelCollection(GetType(CodeElements))
    Public ReadOnly Parent As ProjectItemModel
    Friend ReadOnly Lines As String()
    Friend ReadOnly IsVB As Boolean

    Public Sub New(ByVal Item As ProjectItemModel, ByVal Project As ProjectModel)
        MyBase.New(GetType(FileCodeModel))
        Parent = Item
        CodeElements.Parent = Me
        Dim Source = File.ReadAllText(Item.UnixPath)
        Lines = System.Text.RegularExpressions.Regex.Split(Source, "\r\n|\n|\r")
        IsVB = Item.UnixPath.EndsWith(".vb", StringComparison.OrdinalIgnoreCase)
        If IsVB Then
            Dim Root = CType(VisualBasic.VisualBasicSyntaxTree.ParseText(Source).GetRoot(), VBS.CompilationUnitSyntax)
            ' Visual Basic names start with the project's root namespace.
            AddVB(Root.Members, CodeElements, Project.RootNamespace, Nothing)
        Else
            AddCS(CType(CSharp.CSharpSyntaxTree.ParseText(Source).GetRoot(), CSS.CompilationUnitSyntax).Members, CodeElements, "", Nothing)
        End If
    End Sub

    Private Function NewElement(ByVal Node As SyntaxNode, ByVal Kind As vsCMElement, ByVal Name As String, ByVal ParentName As String, ByVal Into As ModelCollection) As CodeElementModel
        Dim e = New CodeElementModel(Kind, Me, Node)
        e.Name = Name
        e.FullName = If(ParentName = "", Name, ParentName & "." & Name)
        Into.Items.Add(e)
        Return e
    End Function

    ''' <summary>The "'''" or "///" lines just above the declaration, as a &lt;doc&gt; element.</summary>
    Friend Function DocCommentAbove(ByVal Line As Integer) As String
        Dim Marker = If(IsVB, "'''", "///")
        Dim Found As New List(Of String)
        Dim i = Line - 2
        Do While i >= 0 AndAlso Lines(i).Trim().StartsWith(Marker)
            Dim Text = Lines(i).Trim().Substring(3)
            Found.Insert(0, If(Text.StartsWith(" "), Text.Substring(1), Text))
            i -= 1
        Loop
        If Found.Count = 0 Then Return ""
        Return "<doc>" & vbCrLf & String.Join(vbCrLf, Found) & vbCrLf & "</doc>"
    End Function

    Private Shared Function VbAccess(ByVal Modifiers As SyntaxTokenList, ByVal Fallback As vsCMAccess) As vsCMAccess
        Dim Has = Function(k As String) Modifiers.Any(Function(m) String.Equals(m.Text, k, StringComparison.OrdinalIgnoreCase))
        If Has("Protected") And Has("Friend") Then Return vsCMAccess.vsCMAccessProjectOrProtected
        If Has("Public") Then Return vsCMAccess.vsCMAccessPublic
        If Has("Private") Then Return vsCMAccess.vsCMAccessPrivate
        If Has("Protected") Then Return vsCMAccess.vsCMAccessProtected
        If Has("Friend") Then Return vsCMAccess.vsCMAccessProject
        Return Fallback
    End Function

    Private Shared Function CsAccess(ByVal Modifiers As SyntaxTokenList, ByVal Fallback As vsCMAccess) As vsCMAccess
        Dim Has = Function(k As String) Modifiers.Any(Function(m) m.Text = k)
        If Has("protected") And Has("internal") Then Return vsCMAccess.vsCMAccessProjectOrProtected
        If Has("public") Then Return vsCMAccess.vsCMAccessPublic
        If Has("private") Then Return vsCMAccess.vsCMAccessPrivate
        If Has("protected") Then Return vsCMAccess.vsCMAccessProtected
        If Has("internal") Then Return vsCMAccess.vsCMAccessProject
        Return Fallback
    End Function

    Private Shared Function VbType(ByVal AsClause As VBS.AsClauseSyntax) As String
        If TypeOf AsClause Is VBS.SimpleAsClauseSyntax Then Return CType(AsClause, VBS.SimpleAsClauseSyntax).Type.ToString()
        If TypeOf AsClause Is VBS.AsNewClauseSyntax Then
            Dim NewExpr = CType(AsClause, VBS.AsNewClauseSyntax).NewExpression
            If TypeOf NewExpr Is VBS.ObjectCreationExpressionSyntax Then Return CType(NewExpr, VBS.ObjectCreationExpressionSyntax).Type.ToString()
        End If
        Return "Object"
    End Function

    Private Sub AddVbParameters(ByVal e As CodeElementModel, ByVal List As VBS.ParameterListSyntax)
        If List Is Nothing Then Exit Sub
        For Each p In List.Parameters
            Dim Param = New CodeElementModel(vsCMElement.vsCMElementParameter, Me, p)
            Param.Name = p.Identifier.Identifier.Text
            Param.FullName = Param.Name
            Param.Type = New CodeTypeRefModel(VbType(p.AsClause))
            Param.IsCodeType = False
            e.Parameters.Items.Add(Param)
        Next
    End Sub

    Private Sub AddVB(ByVal Members As IEnumerable(Of VBS.StatementSyntax), ByVal Into As ModelCollection, ByVal ParentName As String, ByVal ParentKind As Object)
        ' Members without an access word: fields are private (public in a structure), types are
        ' Friend, the rest public.
        Dim FieldAccess = If(Equals(ParentKind, vsCMElement.vsCMElementStruct), vsCMAccess.vsCMAccessPublic, vsCMAccess.vsCMAccessPrivate)
        For Each n In Members
            Dim e As CodeElementModel = Nothing
            If TypeOf n Is VBS.NamespaceBlockSyntax Then
                Dim ns = CType(n, VBS.NamespaceBlockSyntax)
                e = NewElement(n, vsCMElement.vsCMElementNamespace, ns.NamespaceStatement.Name.ToString(), ParentName, Into)
                e.IsCodeType = False
                AddVB(ns.Members, e.Members, e.FullName, e.Kind)
            ElseIf TypeOf n Is VBS.TypeBlockSyntax Then
                Dim t = CType(n, VBS.TypeBlockSyntax)
                Dim Kind = If(TypeOf n Is VBS.ClassBlockSyntax, vsCMElement.vsCMElementClass,
                           If(TypeOf n Is VBS.ModuleBlockSyntax, vsCMElement.vsCMElementModule,
                           If(TypeOf n Is VBS.StructureBlockSyntax, vsCMElement.vsCMElementStruct, vsCMElement.vsCMElementInterface)))
                e = NewElement(n, Kind, t.BlockStatement.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(t.BlockStatement.Modifiers, vsCMAccess.vsCMAccessProject)
                e.IsAbstract = t.BlockStatement.Modifiers.Any(Function(m) m.Text = "MustInherit")
                For Each x In t.Inherits.SelectMany(Function(i) i.Types)
                    NewElement(x, vsCMElement.vsCMElementClass, x.ToString(), "", e.Bases)
                Next
                AddVB(t.Members, e.Members, e.FullName, e.Kind)
            ElseIf TypeOf n Is VBS.EnumBlockSyntax Then
                Dim en = CType(n, VBS.EnumBlockSyntax)
                e = NewElement(n, vsCMElement.vsCMElementEnum, en.EnumStatement.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(en.EnumStatement.Modifiers, vsCMAccess.vsCMAccessPublic)
                For Each m In en.Members.OfType(Of VBS.EnumMemberDeclarationSyntax)
                    Dim v = NewElement(m, vsCMElement.vsCMElementVariable, m.Identifier.Text, e.FullName, e.Members)
                    v.InitExpression = If(m.Initializer Is Nothing, "", m.Initializer.Value.ToString())
                    v.IsConstant = True
                    v.Access = vsCMAccess.vsCMAccessPublic
                Next
            ElseIf TypeOf n Is VBS.DelegateStatementSyntax Then
                Dim d = CType(n, VBS.DelegateStatementSyntax)
                e = NewElement(n, vsCMElement.vsCMElementDelegate, d.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(d.Modifiers, vsCMAccess.vsCMAccessPublic)
                e.Type = New CodeTypeRefModel(If(d.AsClause Is Nothing, "Void", VbType(d.AsClause)))
                AddVbParameters(e, d.ParameterList)
            ElseIf TypeOf n Is VBS.EventStatementSyntax Or TypeOf n Is VBS.EventBlockSyntax Then
                Dim ev = If(TypeOf n Is VBS.EventBlockSyntax, CType(n, VBS.EventBlockSyntax).EventStatement, CType(n, VBS.EventStatementSyntax))
                e = NewElement(n, vsCMElement.vsCMElementEvent, ev.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(ev.Modifiers, vsCMAccess.vsCMAccessPublic)
                e.Type = New CodeTypeRefModel(If(ev.AsClause Is Nothing, ev.Identifier.Text & "EventHandler", VbType(ev.AsClause)))
                AddVbParameters(e, ev.ParameterList)
            ElseIf TypeOf n Is VBS.DeclareStatementSyntax Then
                Dim dc = CType(n, VBS.DeclareStatementSyntax)
                e = NewElement(n, vsCMElement.vsCMElementDeclareDecl, dc.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(dc.Modifiers, vsCMAccess.vsCMAccessPublic)
                e.FunctionKind = If(dc.AsClause Is Nothing, vsCMFunction.vsCMFunctionSub, vsCMFunction.vsCMFunctionFunction)
                e.Type = New CodeTypeRefModel(If(dc.AsClause Is Nothing, "Void", VbType(dc.AsClause)))
                AddVbParameters(e, dc.ParameterList)
            ElseIf TypeOf n Is VBS.MethodBlockBaseSyntax Or TypeOf n Is VBS.MethodStatementSyntax Then
                If TypeOf n Is VBS.PropertyBlockSyntax Or TypeOf n Is VBS.EventBlockSyntax Then Continue For
                Dim s = If(TypeOf n Is VBS.MethodBlockBaseSyntax, CType(n, VBS.MethodBlockBaseSyntax).BlockStatement, CType(n, VBS.MethodBaseSyntax))
                Dim Name As String
                Dim Kind As vsCMFunction
                Dim TypeName As String = "Void"
                If TypeOf s Is VBS.SubNewStatementSyntax Then
                    Name = "New"
                    Kind = vsCMFunction.vsCMFunctionConstructor
                ElseIf TypeOf s Is VBS.OperatorStatementSyntax Then
                    Name = CType(s, VBS.OperatorStatementSyntax).OperatorToken.Text
                    Kind = vsCMFunction.vsCMFunctionOperator
                    TypeName = VbType(CType(s, VBS.OperatorStatementSyntax).AsClause)
                Else
                    Dim ms = CType(s, VBS.MethodStatementSyntax)
                    Name = ms.Identifier.Text
                    Kind = If(ms.AsClause Is Nothing And ms.SubOrFunctionKeyword.Text = "Sub", vsCMFunction.vsCMFunctionSub, vsCMFunction.vsCMFunctionFunction)
                    If Kind = vsCMFunction.vsCMFunctionFunction Then TypeName = VbType(ms.AsClause)
                End If
                e = NewElement(n, vsCMElement.vsCMElementFunction, Name, ParentName, Into)
                e.Access = VbAccess(s.Modifiers, vsCMAccess.vsCMAccessPublic)
                e.FunctionKind = Kind
                e.Type = New CodeTypeRefModel(TypeName)
                e.IsShared = s.Modifiers.Any(Function(m) m.Text = "Shared")
                e.CanOverride = s.Modifiers.Any(Function(m) m.Text = "Overridable" Or m.Text = "MustOverride" Or m.Text = "Overrides")
                AddVbParameters(e, s.ParameterList)
            ElseIf TypeOf n Is VBS.PropertyBlockSyntax Or TypeOf n Is VBS.PropertyStatementSyntax Then
                Dim ps = If(TypeOf n Is VBS.PropertyBlockSyntax, CType(n, VBS.PropertyBlockSyntax).PropertyStatement, CType(n, VBS.PropertyStatementSyntax))
                e = NewElement(n, vsCMElement.vsCMElementProperty, ps.Identifier.Text, ParentName, Into)
                e.Access = VbAccess(ps.Modifiers, vsCMAccess.vsCMAccessPublic)
                e.Type = New CodeTypeRefModel(VbType(ps.AsClause))
                e.IsShared = ps.Modifiers.Any(Function(m) m.Text = "Shared")
                Dim Accessor = Function()
                                   Dim a = New CodeElementModel(vsCMElement.vsCMElementFunction, Me, n)
                                   a.Name = ps.Identifier.Text
                                   a.FullName = e.FullName
                                   a.Type = e.Type
                                   AddVbParameters(a, ps.ParameterList)
                                   Return a
                               End Function
                If Not ps.Modifiers.Any(Function(m) m.Text = "WriteOnly") Then e.Getter = Accessor()
                If Not ps.Modifiers.Any(Function(m) m.Text = "ReadOnly") Then e.Setter = Accessor()
            ElseIf TypeOf n Is VBS.FieldDeclarationSyntax Then
                Dim f = CType(n, VBS.FieldDeclarationSyntax)
                For Each d In f.Declarators
                    For Each id In d.Names
                        Dim v = NewElement(n, vsCMElement.vsCMElementVariable, id.Identifier.Text, ParentName, Into)
                        v.Access = VbAccess(f.Modifiers, FieldAccess)
                        v.IsConstant = f.Modifiers.Any(Function(m) m.Text = "Const")
                        v.IsShared = f.Modifiers.Any(Function(m) m.Text = "Shared")
                        v.Type = New CodeTypeRefModel(VbType(d.AsClause))
                        v.InitExpression = If(d.Initializer Is Nothing, "", d.Initializer.Value.ToString())
                    Next
                Next
            End If
        Next
        MarkOverloads(Into)
    End Sub

    Private Sub AddCsParameters(ByVal e As CodeElementModel, ByVal List As CSS.BaseParameterListSyntax)
        If List Is Nothing Then Exit Sub
        For Each p In List.Parameters
            Dim Param = New CodeElementModel(vsCMElement.vsCMElementParameter, Me, p)
            Param.Name = p.Identifier.Text
            Param.FullName = Param.Name
            Param.Type = New CodeTypeRefModel(If(p.Type Is Nothing, "", p.Type.ToString()))
            Param.IsCodeType = False
            e.Parameters.Items.Add(Param)
        Next
    End Sub

    Private Sub AddCS(ByVal Members As IEnumerable(Of CSS.MemberDeclarationSyntax), ByVal Into As ModelCollection, ByVal ParentName As String, ByVal ParentKind As Object)
        Dim MemberAccess = If(Equals(ParentKind, vsCMElement.vsCMElementInterface), vsCMAccess.vsCMAccessPublic, vsCMAccess.vsCMAccessPrivate)
        For Each n In Members
            Dim e As CodeElementModel = Nothing
            Dim Static1 = n.Modifiers.Any(Function(m) m.Text = "static")
            If TypeOf n Is CSS.BaseNamespaceDeclarationSyntax Then
                Dim ns = CType(n, CSS.BaseNamespaceDeclarationSyntax)
                e = NewElement(n, vsCMElement.vsCMElementNamespace, ns.Name.ToString(), ParentName, Into)
                e.IsCodeType = False
                AddCS(ns.Members, e.Members, e.FullName, e.Kind)
            ElseIf TypeOf n Is CSS.TypeDeclarationSyntax Then
                Dim t = CType(n, CSS.TypeDeclarationSyntax)
                Dim Kind = If(TypeOf n Is CSS.StructDeclarationSyntax, vsCMElement.vsCMElementStruct,
                           If(TypeOf n Is CSS.InterfaceDeclarationSyntax, vsCMElement.vsCMElementInterface, vsCMElement.vsCMElementClass))
                e = NewElement(n, Kind, t.Identifier.Text, ParentName, Into)
                e.Access = CsAccess(t.Modifiers, If(ParentKind Is Nothing Or Equals(ParentKind, vsCMElement.vsCMElementNamespace), vsCMAccess.vsCMAccessProject, vsCMAccess.vsCMAccessPrivate))
                e.IsAbstract = t.Modifiers.Any(Function(m) m.Text = "abstract")
                If t.BaseList IsNot Nothing Then
                    For Each x In t.BaseList.Types
                        NewElement(x, vsCMElement.vsCMElementClass, x.ToString(), "", e.Bases)
                    Next
                End If
                AddCS(t.Members, e.Members, e.FullName, e.Kind)
            ElseIf TypeOf n Is CSS.EnumDeclarationSyntax Then
                Dim en = CType(n, CSS.EnumDeclarationSyntax)
                e = NewElement(n, vsCMElement.vsCMElementEnum, en.Identifier.Text, ParentName, Into)
                e.Access = CsAccess(en.Modifiers, vsCMAccess.vsCMAccessProject)
                For Each m In en.Members
                    Dim v = NewElement(m, vsCMElement.vsCMElementVariable, m.Identifier.Text, e.FullName, e.Members)
                    v.InitExpression = If(m.EqualsValue Is Nothing, "", m.EqualsValue.Value.ToString())
                    v.IsConstant = True
                    v.Access = vsCMAccess.vsCMAccessPublic
                Next
            ElseIf TypeOf n Is CSS.DelegateDeclarationSyntax Then
                Dim d = CType(n, CSS.DelegateDeclarationSyntax)
                e = NewElement(n, vsCMElement.vsCMElementDelegate, d.Identifier.Text, ParentName, Into)
                e.Access = CsAccess(d.Modifiers, vsCMAccess.vsCMAccessProject)
                e.Type = New CodeTypeRefModel(d.ReturnType.ToString())
                AddCsParameters(e, d.ParameterList)
            ElseIf TypeOf n Is CSS.EventFieldDeclarationSyntax Then
                Dim ef = CType(n, CSS.EventFieldDeclarationSyntax)
                For Each v In ef.Declaration.Variables
                    Dim ev = NewElement(n, vsCMElement.vsCMElementEvent, v.Identifier.Text, ParentName, Into)
                    ev.Access = CsAccess(ef.Modifiers, MemberAccess)
                    ev.Type = New CodeTypeRefModel(ef.Declaration.Type.ToString())
                Next
            ElseIf TypeOf n Is CSS.EventDeclarationSyntax Then
                Dim ed = CType(n, CSS.EventDeclarationSyntax)
                e = NewElement(n, vsCMElement.vsCMElementEvent, ed.Identifier.Text, ParentName, Into)
                e.Access = CsAccess(ed.Modifiers, MemberAccess)
                e.Type = New CodeTypeRefModel(ed.Type.ToString())
            ElseIf TypeOf n Is CSS.BaseMethodDeclarationSyntax Then
                Dim Name As String
                Dim Kind = vsCMFunction.vsCMFunctionFunction
                Dim TypeName = "void"
                If TypeOf n Is CSS.MethodDeclarationSyntax Then
                    Name = CType(n, CSS.MethodDeclarationSyntax).Identifier.Text
                    TypeName = CType(n, CSS.MethodDeclarationSyntax).ReturnType.ToString()
                ElseIf TypeOf n Is CSS.ConstructorDeclarationSyntax Then
                    Name = CType(n, CSS.ConstructorDeclarationSyntax).Identifier.Text
                    Kind = vsCMFunction.vsCMFunctionConstructor
                ElseIf TypeOf n Is CSS.DestructorDeclarationSyntax Then
                    Name = "~" & CType(n, CSS.DestructorDeclarationSyntax).Identifier.Text
                    Kind = vsCMFunction.vsCMFunctionDestructor
                ElseIf TypeOf n Is CSS.OperatorDeclarationSyntax Then
                    Name = "operator " & CType(n, CSS.OperatorDeclarationSyntax).OperatorToken.Text
                    Kind = vsCMFunction.vsCMFunctionOperator
                    TypeName = CType(n, CSS.OperatorDeclarationSyntax).ReturnType.ToString()
                Else
                    Continue For
                End If
                e = NewElement(n, vsCMElement.vsCMElementFunction, Name, ParentName, Into)
                e.Access = CsAccess(n.Modifiers, MemberAccess)
                e.FunctionKind = Kind
                e.Type = New CodeTypeRefModel(TypeName)
                e.IsShared = Static1
                e.CanOverride = n.Modifiers.Any(Function(m) m.Text = "virtual" Or m.Text = "abstract" Or m.Text = "override")
                AddCsParameters(e, CType(n, CSS.BaseMethodDeclarationSyntax).ParameterList)
            ElseIf TypeOf n Is CSS.BasePropertyDeclarationSyntax Then
                Dim bp = CType(n, CSS.BasePropertyDeclarationSyntax)
                Dim Name = If(TypeOf n Is CSS.PropertyDeclarationSyntax, CType(n, CSS.PropertyDeclarationSyntax).Identifier.Text, "this")
                e = NewElement(n, vsCMElement.vsCMElementProperty, Name, ParentName, Into)
                e.Access = CsAccess(n.Modifiers, MemberAccess)
                e.Type = New CodeTypeRefModel(bp.Type.ToString())
                e.IsShared = Static1
                If bp.AccessorList IsNot Nothing Then
                    For Each a In bp.AccessorList.Accessors
                        Dim f = New CodeElementModel(vsCMElement.vsCMElementFunction, Me, a)
                        f.Name = Name
                        f.FullName = e.FullName
                        f.Type = e.Type
                        If TypeOf n Is CSS.IndexerDeclarationSyntax Then AddCsParameters(f, CType(n, CSS.IndexerDeclarationSyntax).ParameterList)
                        If a.Keyword.Text = "get" Then e.Getter = f Else e.Setter = f
                    Next
                Else
                    e.Getter = New CodeElementModel(vsCMElement.vsCMElementFunction, Me, n)
                End If
            ElseIf TypeOf n Is CSS.FieldDeclarationSyntax Then
                Dim f = CType(n, CSS.FieldDeclarationSyntax)
                For Each v In f.Declaration.Variables
                    Dim fe = NewElement(n, vsCMElement.vsCMElementVariable, v.Identifier.Text, ParentName, Into)
                    fe.Access = CsAccess(f.Modifiers, MemberAccess)
                    fe.IsConstant = f.Modifiers.Any(Function(m) m.Text = "const")
                    fe.IsShared = Static1
                    fe.Type = New CodeTypeRefModel(f.Declaration.Type.ToString())
                    fe.InitExpression = If(v.Initializer Is Nothing, "", v.Initializer.Value.ToString())
                Next
            End If
        Next
        MarkOverloads(Into)
    End Sub

    Private Shared Sub MarkOverloads(ByVal Into As ModelCollection)
        For Each Group In Into.Items.Cast(Of CodeElementModel).Where(Function(x) x.Kind = vsCMElement.vsCMElementFunction).GroupBy(Function(x) x.Name).Where(Function(g) g.Count() > 1)
            For Each f In Group
                f.IsOverloaded = True
            Next
        Next
    End Sub
End Class

''' <summary>
''' One code element; the interfaces of its proxy follow its kind (CodeClass, CodeFunction, ...),
''' and late-bound reads reach the same members.
''' </summary>
Public Class CodeElementModel
    Inherits DteModel
    Public Kind As vsCMElement
    Public Name As String
    Public FullName As String
    Public Access As vsCMAccess = vsCMAccess.vsCMAccessPublic
    Public ReadOnly StartPoint As Object
    Public ReadOnly EndPoint As Object
    Public DocComment As String
    Public Comment As String = ""
    Public ExtenderCATID As String = ""
    Public InfoLocation As vsCMInfoLocation = vsCMInfoLocation.vsCMInfoLocationProject
    Public IsCodeType As Boolean = True
    Public IsShared As Boolean
    Public IsConstant As Boolean
    Public IsAbstract As Boolean
    Public IsOverloaded As Boolean
    Public CanOverride As Boolean
    Public InitExpression As String = ""
    Public FunctionKind As vsCMFunction
    Public Type As CodeTypeRefModel
    Public Getter As CodeElementModel
    Public Setter As CodeElementModel
    Public ReadOnly Members As New ModelCollection(GetType(CodeElements))
    Public ReadOnly Parameters As New ModelCollection(GetType(CodeElements))
    Public ReadOnly Bases As New ModelCollection(GetType(CodeElements))
    Private ReadOnly Model As FileCodeModelModel

    Private Shared Function KindInterfaces(ByVal Kind As vsCMElement) As Type()
        Select Case Kind
            Case vsCMElement.vsCMElementClass, vsCMElement.vsCMElementModule
                Return {GetType(CodeElement), GetType(CodeType), GetType(CodeClass)}
            Case vsCMElement.vsCMElementStruct
                Return {GetType(CodeElement), GetType(CodeType), GetType(CodeStruct)}
            Case vsCMElement.vsCMElementInterface
                Return {GetType(CodeElement), GetType(CodeType), GetType(CodeInterface)}
            Case vsCMElement.vsCMElementEnum
                Return {GetType(CodeElement), GetType(CodeType), GetType(CodeEnum)}
            Case vsCMElement.vsCMElementDelegate
                Return {GetType(CodeElement), GetType(CodeType), GetType(CodeDelegate)}
            Case vsCMElement.vsCMElementNamespace
                Return {GetType(CodeElement), GetType(CodeNamespace)}
            Case vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementDeclareDecl
                Return {GetType(CodeElement), GetType(CodeFunction)}
            Case vsCMElement.vsCMElementProperty
                Return {GetType(CodeElement), GetType(CodeProperty)}
            Case vsCMElement.vsCMElementVariable
                Return {GetType(CodeElement), GetType(CodeVariable)}
            Case vsCMElement.vsCMElementEvent
                Return {GetType(CodeElement), GetType(EnvDTE80.CodeEvent)}
            Case Else
                Return {GetType(CodeElement), GetType(CodeParameter)}
        End Select
    End Function

    Public Sub New(ByVal Kind As vsCMElement, ByVal Model As FileCodeModelModel, ByVal Node As SyntaxNode)
        MyBase.New(KindInterfaces(Kind))
        Me.Kind = Kind
        Me.Model = Model
        Members.Parent = Me
        Dim Span = Node.GetLocation().GetLineSpan()
        StartPoint = New LinePointModel(Span.StartLinePosition.Line + 1)
        EndPoint = New LinePointModel(Span.EndLinePosition.Line + 1)
        DocComment = Model.DocCommentAbove(Span.StartLinePosition.Line + 1)
    End Sub

    Public ReadOnly Property ProjectItem As Object
        Get
            Return Model.Parent
        End Get
    End Property

    Public ReadOnly Property Children As Object
        Get
            Return Members
        End Get
    End Property
End Class

Public Class LinePointModel
    Inherits DteModel
    Public ReadOnly Line As Integer

    Public Sub New(ByVal Line As Integer)
        MyBase.New(GetType(TextPoint))
        Me.Line = Line
    End Sub
End Class

Public Class CodeTypeRefModel
    Inherits DteModel
    Public ReadOnly AsString As String
    Public ReadOnly AsFullName As String

    Public Sub New(ByVal TypeName As String)
        MyBase.New(GetType(CodeTypeRef))
        AsString = TypeName
        AsFullName = TypeName
    End Sub
End Class
