' Turns one source file of a Visual Studio project into plain-text temp files, reading its
' structure through the EnvDTE code model and its text through an EditPoint. SourceToTextMain sets
' the order: aInitSourceData sizes the SOURCEINFO tables, SetSourceData and SetSourceDataSub fill
' them from the code elements, and SetInheritsData scans class headers. Then PrintFormInfo,
' PrintClassInfo and PrintSource each write their own file under mPrjTmpDirName, named from the
' class name, the file name and an extension. SOURCEINFO is the shared state: each table is filled
' from index 1, and its count field is the index of the last used slot. The printers fetch
' per-line records through Comment.SetAttData and split them with SetDevData, and each one rewinds
' the EditPoint to the document start, so none depends on where the previous one left it.
Option Strict Off
Option Explicit On

Imports EnvDTE
Imports EnvDTE.vsCMElement
Imports VB = Microsoft.VisualBasic

Module SourceToText

	''' <summary>
	''' Set by aInitSourceData for every file: True unless the DeclareEvent ini setting reads
	''' exactly True. While True, SetSourceDataSub records Declare statements and fills EventData;
	''' otherwise both are left out.
	''' </summary>
	Private mIsDeclareEvent As Boolean
	
    ''' <summary>
    ''' Per-file collection of code-model data. Each count field pairs with one array; entries start
    ''' at index 1, so slot 0 stays unused. ClassName, FileName and FullName end up describing the
    ''' last class or module SetSourceData visits.
    ''' </summary>
    Public Structure SOURCEINFO
        Dim ClassName As String
        Dim FileName As String
        Dim FullName As String
        Dim fCount As Integer ' Member GetCount
        Dim sCount As Integer ' Structure GetCount
        Dim cCount As Integer ' Const , Variable GetCount
        Dim eCount As Integer ' Enum GetCount
        Dim iCount As Integer ' Interface GetCount
        Dim dCount As Integer ' Delegate GetCount
        Dim vCount As Integer ' Event GetCount
        Dim nCount As Integer ' Namespace GetCount
        Dim lCount As Integer ' Class, Module GetCount
        Dim tCount As Integer ' Event GetCount C#
        ''' <summary>
        ''' Holds functions, properties and Declare statements; the Data field tells them apart.
        ''' </summary>
        Dim FuncData() As FUNCINFO
        Dim StructData() As STRUCTINFO
        Dim CnstVarbData() As CNSTVARBINFO
        Dim EnumData() As STRUCTINFO
        Dim InterfaceData() As STRUCTINFO
        Dim DelegateData() As FUNCINFO
        Dim EventData() As FUNCINFO
        Dim NamespaceData() As NAMESPACEINFO
        Dim ClassData() As CLASSINFO
        Dim EventCsData() As EVENTCSINFO

        ''' <summary>
        ''' Gives each array upper bound SRCDATAMAX. A Structure has no constructor that could do
        ''' this, so aInitSourceData must call it before anything is stored.
        ''' </summary>
        Sub Initialize()
            ReDim FuncData(SRCDATAMAX)
            ReDim StructData(SRCDATAMAX)
            ReDim CnstVarbData(SRCDATAMAX)
            ReDim EnumData(SRCDATAMAX)
            ReDim InterfaceData(SRCDATAMAX)
            ReDim DelegateData(SRCDATAMAX)
            ReDim EventData(SRCDATAMAX)
            ReDim NamespaceData(SRCDATAMAX)
            ReDim ClassData(SRCDATAMAX)
            ReDim EventCsData(SRCDATAMAX)
        End Sub
    End Structure

    ''' <summary>
    ''' One entry for a function, property, Declare, delegate or event. Flags such as IsOverloaded,
    ''' IsShared and CanOverride hold the text of a Boolean ("True"/"False"). They stay empty when
    ''' XML output is off or SetSourceFuncData could not read them.
    ''' </summary>
    Public Structure FUNCINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        Dim Access As String
        Dim Type As String
        Dim ArgCount As Integer
        Dim Args() As ARGSINFO
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim IsOverloaded As String
        Dim IsShared As String
        Dim IsCodeType As String
        Dim CanOverride As String
        Dim DocComment As String
        Dim Comment As String
        Dim AsFullName As String
        Dim ExtenderCATID As String
        Dim InfoLocation As String

        ''' <summary>
        ''' Args must exist before SetSourceParameters writes into it. aInitSourceData does this for
        ''' the FuncData, DelegateData and EventData slots 1 to SRCDATAMAX.
        ''' </summary>
        Sub Initialize()
            ReDim Args(MEMBERMAX)
        End Sub
    End Structure

    ''' <summary>
    ''' Shared by structures, enums and interfaces. Data says which (Struct, Enum or Interface), and
    ''' MemberData lists their members from index 1, at most MEMBERMAX.
    ''' </summary>
    Public Structure STRUCTINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        Dim Access As String
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim Comment As String
        Dim DocComment As String
        Dim ExtenderCATID As String
        Dim Kind As String
        Dim MemberCount As Integer
        Dim MemberData() As MEMBERINFO

        Sub Initialize()
            ReDim MemberData(MEMBERMAX)
        End Sub
    End Structure

    Public Structure ARGSINFO
        Dim Name As String
        Dim FullName As String
        Dim ExtenderCATID As String
        Dim IsCodeType As String
    End Structure

    Public Structure CLASSINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        Dim FileName As String
        Dim Access As String
        ''' <summary>
        ''' Filled from Members.Count by implicit conversion under Option Strict Off, so it holds
        ''' the count as text.
        ''' </summary>
        Dim MemberCount As String
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim InheritsStr As String
        Dim Comment As String
        Dim DocComment As String
        Dim ExtenderCATID As String
        Dim InfoLocation As String
        Dim IsAbstract As String
        Dim IsCodeType As String
    End Structure

    Public Structure CNSTVARBINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        Dim Access As String
        Dim Type As String
        Dim InitExpression As String
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim Kind As String
        Dim InfoLocation As String
        Dim DocComment As String
        Dim Comment As String
        Dim ExtenderCATID As String
        Dim IsCodeType As String
        Dim IsShared As String
    End Structure

    Public Structure EVENTCSINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        Dim Type As String
        Dim StartLine As Integer
        Dim EndLine As Integer
    End Structure

    ''' <summary>
    ''' StartLine and EndLine are filled only for members that are not enum members and, in VB, not
    ''' variables. XStartLine and XEndLine are filled for any member when XML output is on for VB.
    ''' </summary>
    Public Structure MEMBERINFO
        Dim Name As String
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim XStartLine As Integer
        Dim XEndLine As Integer
        Dim ExtenderCATID As String
        Dim FullName As String
    End Structure

    Public Structure NAMESPACEINFO
        Dim Data As String
        Dim Name As String
        Dim FullName As String
        ''' <summary>
        ''' Like CLASSINFO.MemberCount, a String that receives Members.Count by implicit conversion.
        ''' </summary>
        Dim MemberCount As String
        Dim StartLine As Integer
        Dim EndLine As Integer
        Dim Comment As String
        Dim ExtenderCATID As String
        Dim IsCodeType As String
        Dim InfoLocation As String
        Dim Kind As String
    End Structure

    ''' <summary>
    ''' Markers and separator of the record text that Comment.SetAttData returns. SetDevData cuts a
    ''' record after SN_SYSDATA, ends it at SN_MPARR2 and splits it on SN_SEP.
    ''' </summary>
    Public Const SN_SEP As String = "○"
    Public Const SN_SYSDATA As String = "[[●○"
    Public Const SN_MPARR2 As String = "]]"
    Public Const SN_XMLCMT As String = "{{●"
    Public Const SN_CPARR2 As String = "}}"

    ''' <summary>
    ''' Kind names stored in the Data fields and read back as field SNN_DATA of a record;
    ''' PrintClassInfo and PrintSource branch on them.
    ''' </summary>
    Public Const SN_PROC As String = "Procedure"
    Public Const SN_STRUCT As String = "Struct"
    Public Const SN_MEMSUB As String = "MemSub"
    Public Const SN_MEMSUBEND As String = "MemSEnd"
    Private Const SN_CONST As String = "Const"
    Private Const SN_VARB As String = "Variable"
    Public Const SN_PROP As String = "Prop"
    Public Const SN_ENUM As String = "Enum"
    Public Const SN_INTERFACE As String = "Interface"
    Public Const SN_DELEGATE As String = "Delegate"
    Public Const SN_EVENT As String = "Event"
    Private Const SN_NAMESPACE As String = "Namespace"
    Private Const SN_CLASS As String = "Class"
    Private Const SN_MODULE As String = "Module"
    Public Const SN_END As String = "End"

    Private Const C_CLASS As String = "class"

    ''' <summary>
    ''' PrintSource does not put a procedure's comment ahead of a line that contains this attribute
    ''' once spaces are cut.
    ''' </summary>
    Private Const S_DLLIMPORT As String = "[DllImport("

    ''' <summary>
    ''' Field positions inside a record split by SetDevData: kind, access, name, count, full name
    ''' and function type.
    ''' </summary>
    Private Const SNN_DATA As Integer = 1
    Private Const SNN_ACCESS As Integer = 2
    Private Const SNN_NAME As Integer = 3

    Private Const SNN_COUNT As Integer = 4
    Private Const SNN_FULLNAME As Integer = 5
    Private Const SNN_FUNCTYPE As Integer = 6

    ''' <summary>
    ''' Upper bound of the scratch arrays used for split record fields, class names, control lists
    ''' and InitializeComponent lines.
    ''' </summary>
    Private Const ARR_MAX As Integer = 1024

    ' Local Code 
    Private Const S_ATT_VB_NAME As String = "Attribute VB_Name = "
    ''' <summary>
    ''' Searched for by SetInheritsData on VB class lines; the text after it becomes InheritsStr.
    ''' </summary>
    Private Const S_INHERITS As String = "Inherits "
    ''' <summary>
    ''' Only methods with exactly this name are scanned for control property assignments.
    ''' </summary>
    Private Const S_CTLDEFFUNC As String = "InitializeComponent"
    ''' <summary>
    ''' Prefixes that mark designer assignments to a form member: Me. for VB, this. for C#.
    ''' </summary>
    Private Const S_MEP As String = "Me."
    Private Const S_THISP As String = "this."

    ''' <summary>
    ''' Besides the #If handling, S_P_TRUE is the value that turns mIsDeclareEvent off when the
    ''' DeclareEvent ini setting holds it.
    ''' </summary>
    Private Const S_P_TRUE As String = "True"
    Private Const S_P_FALSE As String = "False"
    Private Const S_P_IF As String = "#If "
    Private Const S_P_THEN As String = "Then"
    Private Const S_P_CONST As String = "#Const "

    ' C#
    Private Const S_P_DEFINE As String = "#define "

    ''' <summary>
    ''' Capacity of every SOURCEINFO table. An element found when its table already holds SRCDATAMAX
    ''' entries is dropped without notice.
    ''' </summary>
    Public Const SRCDATAMAX As Integer = 1024
    ''' <summary>
    ''' Parameter cap in SetSourceParameters. It must not exceed MEMBERMAX, the bound Args gets in
    ''' FUNCINFO.Initialize.
    ''' </summary>
    Private Const ARGSMAX As Integer = 256
    Private Const MEMBERMAX As Integer = 256 ' (Struct, enum)

	''' <summary>
	''' Walks one level of code elements and hands each one it keeps to SetSourceDataSub. Namespaces
	''' are recorded and then walked recursively, so classes inside them are reached. A class or
	''' module is recorded, becomes the current class (in SourceData and in the ByRef ClassName,
	''' with the last one winning), and has its direct members recorded. The members of nested types
	''' are not walked, and other kinds met at this level are ignored.
	''' </summary>
	Private Sub SetSourceData(ByVal nCodeElements As CodeElements, ByRef SourceData As SOURCEINFO, ByRef ClassName As String)
		Dim nCodeElement As CodeElement
		Dim nMember As CodeElement
		Dim nCls As CodeType

        For Each nCodeElement In nCodeElements

            ' Diagnostic dump of classes, done only when the X_ADDINPUTTEST execution flag is set.
            If (mCheckExecStat(X_ADDINPUTTEST)) Then
                If nCodeElement.Kind = vsCMElement.vsCMElementClass Then DebugPrintClass(CType(nCodeElement, CodeClass))
            End If

            If (nCodeElement.Kind = vsCMElement.vsCMElementStruct) Or (nCodeElement.Kind = vsCMElement.vsCMElementEnum) Or (nCodeElement.Kind = vsCMElement.vsCMElementDelegate) Or (nCodeElement.Kind = vsCMElement.vsCMElementEvent) Or (nCodeElement.Kind = vsCMElement.vsCMElementInterface) Then
                SetSourceDataSub(nCodeElement, SourceData)
            ElseIf (nCodeElement.Kind = vsCMElement.vsCMElementNamespace) Then
                SetSourceDataSub(nCodeElement, SourceData)
                ' CObj late binding reaches Members, which CodeElement itself lacks. The same
                ' SourceData and ClassName are carried down the recursion.
                SetSourceData(CObj(nCodeElement).Members, SourceData, ClassName)

            ElseIf ((nCodeElement.Kind = vsCMElement.vsCMElementClass) Or (nCodeElement.Kind = vsCMElement.vsCMElementModule)) Then
                ' A name holding "?" makes the element be skipped completely, neither recorded nor
                ' walked.
                If (pIndex(nCodeElement.Name, "?") <> 0) Then Continue For

                SetSourceDataSub(nCodeElement, SourceData)
                ' Implicit cast (Option Strict Off) to CodeType, to reach ProjectItem and Members.
                nCls = nCodeElement
                SourceData.ClassName = nCls.Name
                SourceData.FileName = nCls.ProjectItem.Name

                ' The full path of the document is needed only for the XML output.
                If (gPutXml) Then SourceData.FullName = nCls.ProjectItem.Document.FullName
                ClassName = nCls.Name
                For Each nMember In nCls.Members
                    SetSourceDataSub(nMember, SourceData)
                Next
                nCls = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends one code element to each SOURCEINFO table that matches its kind. Counters are copied
    ''' into locals and bumped before writing, so a table's first entry lands in slot 1; a kind
    ''' whose table is full is skipped. The kind tests are separate Ifs, so in C# with
    ''' mIsDeclareEvent on, an event lands in both EventData and EventCsData.
    ''' </summary>
    Private Sub SetSourceDataSub(ByVal Member As CodeElement, ByRef SourceData As SOURCEINFO)
        Dim fCnt As Integer
        Dim cnt As Integer
        Dim sCnt As Integer
        Dim eCnt As Integer
        Dim iCnt As Integer
        Dim dCnt As Integer
        Dim vCnt As Integer
        Dim nCnt As Integer
        Dim lCnt As Integer
        Dim tCnt As Integer

        Dim nCnstVarb As CodeVariable
        Dim nStruct As CodeStruct
        Dim nEnum As CodeEnum
        Dim nInterface As CodeInterface
        Dim nProp As CodeProperty
        Dim nParsVar As CodeElements
        Dim nFunc As CodeFunction
        Dim nDele As CodeDelegate
        Dim nEvent As CodeElement
        Dim nEventCs As CodeElement
        Dim nNsp As CodeNamespace
        Dim nCls As CodeClass

        fCnt = SourceData.fCount
        sCnt = SourceData.sCount
        cnt = SourceData.cCount
        eCnt = SourceData.eCount
        iCnt = SourceData.iCount
        dCnt = SourceData.dCount
        vCnt = SourceData.vCount
        nCnt = SourceData.nCount
        lCnt = SourceData.lCount
        tCnt = SourceData.tCount

        ' With X_ADDINSETSRCERR set, a code-model call that throws loses only its own statement,
        ' and the routine still reaches the counter write-back. Without it the error leaves the
        ' routine, and entries already written are not counted.
        If (mCheckExecStat(X_ADDINSETSRCERR)) Then
            On Error Resume Next
        End If

        If (Member.Kind = vsCMElementVariable) And (cnt < SRCDATAMAX) Then
            nCnstVarb = Member
            cnt = cnt + 1

            ' IsConstant separates constants from fields; PrintFormCtlVarb later keeps only the
            ' Variable entries.
            SourceData.CnstVarbData(cnt).Data = VB.IIf(nCnstVarb.IsConstant, SN_CONST, SN_VARB)
            SourceData.CnstVarbData(cnt).Access = SetVsAccess(nCnstVarb.Access.ToString)
            SourceData.CnstVarbData(cnt).Name = nCnstVarb.Name
            SourceData.CnstVarbData(cnt).FullName = nCnstVarb.FullName
            SourceData.CnstVarbData(cnt).StartLine = nCnstVarb.StartPoint.Line
            SourceData.CnstVarbData(cnt).EndLine = nCnstVarb.EndPoint.Line
            SourceData.CnstVarbData(cnt).Type = nCnstVarb.Type.AsString
            SourceData.CnstVarbData(cnt).DocComment = nCnstVarb.DocComment

            SourceData.CnstVarbData(cnt).InitExpression = VB.Trim(nCnstVarb.InitExpression)

            ' For every type other than string, in any letter case, the initializer is passed
            ' through pStrBtStr with double quotes as both delimiters. String initializers keep
            ' their text as written.
            If UCase(SourceData.CnstVarbData(cnt).Type) <> UCase("string") Then
                SourceData.CnstVarbData(cnt).InitExpression = pStrBtStr(SourceData.CnstVarbData(cnt).InitExpression, """", """")
            End If
            ' These attributes are read only for XML output, and ExtenderCATID only for VB.
            If (gPutXml) Then
                If gLangVB Then SourceData.CnstVarbData(cnt).ExtenderCATID = nCnstVarb.ExtenderCATID

                SourceData.CnstVarbData(cnt).Kind = nCnstVarb.Kind.ToString
                SourceData.CnstVarbData(cnt).InfoLocation = nCnstVarb.InfoLocation.ToString
                SourceData.CnstVarbData(cnt).Comment = nCnstVarb.Comment

                SourceData.CnstVarbData(cnt).IsCodeType = nCnstVarb.IsCodeType.ToString
                SourceData.CnstVarbData(cnt).IsShared = nCnstVarb.IsShared.ToString
            End If
            nCnstVarb = Nothing
        End If

        If (Member.Kind = vsCMElementStruct) And (sCnt < SRCDATAMAX) Then
            nStruct = Member
            sCnt = sCnt + 1
            SetSourceStruct(SourceData.StructData(sCnt), SN_STRUCT, Member, nStruct.Access.ToString)
            nStruct = Nothing
        End If

        If (Member.Kind = vsCMElementEnum) And (eCnt < SRCDATAMAX) Then
            nEnum = Member
            eCnt = eCnt + 1
            SetSourceStruct(SourceData.EnumData(eCnt), SN_ENUM, Member, nEnum.Access.ToString)
            nEnum = Nothing
        End If

        If (Member.Kind = vsCMElementInterface) And (iCnt < SRCDATAMAX) Then
            nInterface = Member
            iCnt = iCnt + 1
            SetSourceStruct(SourceData.InterfaceData(iCnt), SN_INTERFACE, Member, nInterface.Access.ToString)
            nInterface = Nothing
        End If

        ' Properties share FuncData with functions and are told apart by Data = Prop.
        If (Member.Kind = vsCMElementProperty) And (fCnt < SRCDATAMAX) Then ' 2007/06/19
            nProp = Member
            fCnt = fCnt + 1
            SourceData.FuncData(fCnt).Data = SN_PROP
            SourceData.FuncData(fCnt).Name = nProp.Name
            SourceData.FuncData(fCnt).FullName = nProp.FullName
            SourceData.FuncData(fCnt).StartLine = nProp.StartPoint.Line
            SourceData.FuncData(fCnt).EndLine = nProp.EndPoint.Line
            SourceData.FuncData(fCnt).Access = SetVsAccess(nProp.Access.ToString)
            SourceData.FuncData(fCnt).DocComment = nProp.DocComment

            If (gPutXml And gLangVB) Then
                ' Parameters come from the setter when there is one, otherwise from the getter. A
                ' property with neither keeps ArgCount 0, because nParsVar starts as Nothing on
                ' each call.
                If Not nProp.Setter Is Nothing Then
                    nParsVar = nProp.Setter.Parameters

                ElseIf Not nProp.Getter Is Nothing Then
                    nParsVar = nProp.Getter.Parameters
                End If

                If Not nParsVar Is Nothing Then
                    SourceData.FuncData(fCnt).ArgCount = SetSourceParameters(nParsVar, SourceData.FuncData(fCnt).Args)
                End If
                SourceData.FuncData(fCnt).Type = nProp.Type.AsString

                SetSourceFuncData(SourceData.FuncData(fCnt), nProp)
            End If
            nProp = Nothing
        End If

        ' Declare statements are kept only while mIsDeclareEvent is True; ordinary functions are
        ' always kept. Data holds the FunctionKind enum name rather than SN_PROC.
        If ((Member.Kind = vsCMElementFunction) Or (Member.Kind = vsCMElementDeclareDecl)) And (fCnt < SRCDATAMAX) Then
            If mIsDeclareEvent = True Or Member.Kind = vsCMElementFunction Then
                nFunc = Member
                fCnt = fCnt + 1
                SourceData.FuncData(fCnt).Data = nFunc.FunctionKind.ToString
                SourceData.FuncData(fCnt).Name = nFunc.Name
                SourceData.FuncData(fCnt).FullName = nFunc.FullName
                SourceData.FuncData(fCnt).StartLine = nFunc.StartPoint.Line
                SourceData.FuncData(fCnt).EndLine = nFunc.EndPoint.Line
                SourceData.FuncData(fCnt).Access = SetVsAccess(nFunc.Access.ToString)
                SourceData.FuncData(fCnt).DocComment = nFunc.DocComment
                If (gPutXml) Then
                    ' Parameters are read late bound on Member, because CodeElement has no
                    ' Parameters property.
                    SourceData.FuncData(fCnt).ArgCount = SetSourceParameters(CObj(Member).Parameters, SourceData.FuncData(fCnt).Args)
                    SourceData.FuncData(fCnt).Type = nFunc.Type.AsString

                    SetSourceFuncData(SourceData.FuncData(fCnt), nFunc)
                End If
                nFunc = Nothing
            End If
        End If

        ' Delegate parameters are collected even when XML output is off, unlike function and
        ' property parameters.
        If (Member.Kind = vsCMElementDelegate) And (dCnt < SRCDATAMAX) Then
            nDele = Member
            dCnt = dCnt + 1
            SourceData.DelegateData(dCnt).Data = SN_DELEGATE
            SourceData.DelegateData(dCnt).Name = nDele.Name
            SourceData.DelegateData(dCnt).FullName = nDele.FullName
            SourceData.DelegateData(dCnt).StartLine = nDele.StartPoint.Line
            SourceData.DelegateData(dCnt).EndLine = nDele.EndPoint.Line
            SourceData.DelegateData(dCnt).Access = SetVsAccess(nDele.Access.ToString)
            SourceData.DelegateData(dCnt).Type = nDele.Type.AsString
            SourceData.DelegateData(dCnt).ArgCount = SetSourceParameters(CObj(Member).Parameters, SourceData.DelegateData(dCnt).Args)
            SourceData.DelegateData(dCnt).DocComment = nDele.DocComment

            If (gPutXml) Then
                SetSourceFuncData(SourceData.DelegateData(dCnt), nDele)
            End If
            nDele = Nothing
        End If

        ' Events go to EventData only while mIsDeclareEvent is True; here only their name and line
        ' range are read.
        If (mIsDeclareEvent) Then
            If (Member.Kind = vsCMElementEvent) And (vCnt < SRCDATAMAX) Then
                nEvent = Member
                vCnt = vCnt + 1
                SourceData.EventData(vCnt).Data = SN_EVENT
                SourceData.EventData(vCnt).Name = nEvent.Name
                SourceData.EventData(vCnt).FullName = nEvent.FullName
                SourceData.EventData(vCnt).StartLine = nEvent.StartPoint.Line
                SourceData.EventData(vCnt).EndLine = nEvent.EndPoint.Line

                If (gPutXml) Then
                    SetSourceFuncData(SourceData.EventData(vCnt), nEvent)
                End If
                nEvent = Nothing
            End If
        End If

        If (Member.Kind = vsCMElementNamespace) And (nCnt < SRCDATAMAX) Then
            nNsp = Member
            nCnt = nCnt + 1
            SourceData.NamespaceData(nCnt).Data = SN_NAMESPACE
            SourceData.NamespaceData(nCnt).Name = nNsp.Name
            SourceData.NamespaceData(nCnt).FullName = nNsp.FullName
            SourceData.NamespaceData(nCnt).MemberCount = nNsp.Members.Count
            SourceData.NamespaceData(nCnt).StartLine = nNsp.StartPoint.Line
            SourceData.NamespaceData(nCnt).EndLine = nNsp.EndPoint.Line

            If (gPutXml) Then
                If gLangVB Then
                    SourceData.NamespaceData(nCnt).Comment = nNsp.Comment
                    SourceData.NamespaceData(nCnt).ExtenderCATID = nNsp.ExtenderCATID
                End If
                SourceData.NamespaceData(nCnt).IsCodeType = nNsp.IsCodeType.ToString
                SourceData.NamespaceData(nCnt).InfoLocation = nNsp.InfoLocation.ToString
                SourceData.NamespaceData(nCnt).Kind = nNsp.Kind.ToString
            End If
            nNsp = Nothing
        End If

        If ((Member.Kind = vsCMElementClass) Or (Member.Kind = vsCMElementModule)) And (lCnt < SRCDATAMAX) Then
            nCls = Member
            lCnt = lCnt + 1
            ' Records whether the element was a class or a module. SourceToTextMain reads slot 1
            ' of this table to choose the class-info file extension.
            SourceData.ClassData(lCnt).Data = VB.IIf(Member.Kind = vsCMElementClass, SN_CLASS, SN_MODULE)
            SourceData.ClassData(lCnt).Name = nCls.Name
            SourceData.ClassData(lCnt).FullName = nCls.FullName
            SourceData.ClassData(lCnt).FileName = nCls.ProjectItem.Name
            SourceData.ClassData(lCnt).Access = SetVsAccess(nCls.Access.ToString)
            SourceData.ClassData(lCnt).MemberCount = nCls.Members.Count
            SourceData.ClassData(lCnt).StartLine = nCls.StartPoint.Line
            SourceData.ClassData(lCnt).EndLine = nCls.EndPoint.Line
            SourceData.ClassData(lCnt).DocComment = nCls.DocComment

            If (gPutXml) Then
                If (gLangVB) Then
                    SourceData.ClassData(lCnt).ExtenderCATID = nCls.ExtenderCATID
                End If
                SourceData.ClassData(lCnt).InfoLocation = nCls.InfoLocation.ToString
                SourceData.ClassData(lCnt).IsAbstract = nCls.IsAbstract.ToString
                SourceData.ClassData(lCnt).IsCodeType = nCls.IsCodeType.ToString
            End If
            nCls = Nothing
        End If

        ' C# events are kept in their own table together with their type, whatever mIsDeclareEvent
        ' says. Type is read late bound, since nEventCs is a plain CodeElement.
        If (Member.Kind = vsCMElementEvent) And (Not (gLangVB)) And (tCnt < SRCDATAMAX) Then ' 2007/07/03
            nEventCs = Member
            tCnt = tCnt + 1
            SourceData.EventCsData(tCnt).Data = SN_EVENT
            SourceData.EventCsData(tCnt).Name = nEventCs.Name
            SourceData.EventCsData(tCnt).FullName = nEventCs.FullName
            SourceData.EventCsData(tCnt).StartLine = nEventCs.StartPoint.Line
            SourceData.EventCsData(tCnt).EndLine = nEventCs.EndPoint.Line
            SourceData.EventCsData(tCnt).Type = CObj(nEventCs).Type.AsString
            nEventCs = Nothing
        End If

        ' Write-back of the locals. Without it, the next call would start from the old counts and
        ' overwrite these entries.
        SourceData.fCount = fCnt
        SourceData.sCount = sCnt
        SourceData.cCount = cnt
        SourceData.eCount = eCnt
        SourceData.iCount = iCnt
        SourceData.dCount = dCnt
        SourceData.vCount = vCnt
        SourceData.nCount = nCnt
        SourceData.lCount = lCnt
        SourceData.tCount = tCnt
    End Sub

    ''' <summary>
    ''' Fills one STRUCTINFO for a struct, enum or interface. Access arrives as the vsCMAccess enum
    ''' name and is shortened by SetVsAccess. DocComment, Comment and Members are read late bound,
    ''' since the plain CodeElement parameter does not expose them.
    ''' </summary>
    Private Sub SetSourceStruct(ByRef StructData As STRUCTINFO, ByVal StructType As String, ByVal Member As CodeElement, ByVal Access As String)
        StructData.Data = StructType
        StructData.Name = Member.Name
        StructData.FullName = Member.FullName
        StructData.Access = SetVsAccess(Access)
        StructData.StartLine = Member.StartPoint.Line
        StructData.EndLine = Member.EndPoint.Line
        StructData.DocComment = CObj(Member).DocComment

        If (gPutXml And gLangVB) Then
            StructData.Comment = CObj(Member).Comment
            StructData.ExtenderCATID = Member.ExtenderCATID
            StructData.Kind = Member.Kind.ToString
        End If

        StructData.MemberCount = SetSourceStructMembers(StructData, CObj(Member).Members)
    End Sub

    ''' <summary>
    ''' Copies member names into MemberData from index 1 and returns how many were stored. It stops
    ''' after MEMBERMAX, so the bound set by STRUCTINFO.Initialize is never passed.
    ''' </summary>
    Private Function SetSourceStructMembers(ByRef StructData As STRUCTINFO, ByVal Members As CodeElements) As Integer
        Dim cnt As Integer = 0
        Dim nMember As CodeElement
        For Each nMember In Members
            cnt = cnt + 1
            StructData.MemberData(cnt).Name = nMember.Name
            If (gPutXml And gLangVB) Then
                ' Once reached, On Error Resume Next stays in force for the rest of the function,
                ' including later members and the line reads below.
                On Error Resume Next
                StructData.MemberData(cnt).ExtenderCATID = nMember.ExtenderCATID
                StructData.MemberData(cnt).FullName = nMember.FullName
                StructData.MemberData(cnt).XStartLine = nMember.StartPoint.Line
                StructData.MemberData(cnt).XEndLine = nMember.EndPoint.Line
            End If

            ' Comparison binds tighter than Not, so this reads: (the member is not a variable, or
            ' the language is not VB) and the parent is not an enum. A VB structure field
            ' therefore gets no StartLine, and an enum member never does.
            If (Not nMember.Kind = vsCMElementVariable Or Not gLangVB) And Members.Parent.kind <> vsCMElementEnum Then
                StructData.MemberData(cnt).StartLine = nMember.StartPoint.Line
                StructData.MemberData(cnt).EndLine = nMember.EndPoint.Line
            End If

            ' Exit after storing slot MEMBERMAX; further members are not counted, so the returned
            ' count caps at MEMBERMAX.
            If (cnt = MEMBERMAX) Then Exit For
        Next
        SetSourceStructMembers = cnt
    End Function

    ''' <summary>
    ''' Reads the optional attributes late bound for functions, properties, delegates and events
    ''' alike. With On Error Resume Next, any property that fails only leaves its own field empty
    ''' while the remaining ones are still read.
    ''' </summary>
    Private Sub SetSourceFuncData(ByRef FuncData As FUNCINFO, ByVal nCodeElement As CodeElement)
        On Error Resume Next
        FuncData.IsOverloaded = CObj(nCodeElement).IsOverloaded.ToString
        FuncData.IsShared = CObj(nCodeElement).IsShared.ToString

        FuncData.IsCodeType = nCodeElement.IsCodeType.ToString
        FuncData.CanOverride = CObj(nCodeElement).CanOverride.ToString
        FuncData.Comment = CObj(nCodeElement).Comment
        FuncData.AsFullName = CObj(nCodeElement).Type.AsFullName

        FuncData.ExtenderCATID = nCodeElement.ExtenderCATID
        FuncData.InfoLocation = nCodeElement.InfoLocation.ToString
    End Sub

    ''' <summary>
    ''' Writes parameter names into Args from index 1 and returns the count, stopping at ARGSMAX.
    ''' cnt starts at 0 by default, so an empty collection returns 0.
    ''' </summary>
    Private Function SetSourceParameters(ByVal nParameters As CodeElements, ByRef Args() As ARGSINFO) As Integer
        Dim cnt As Integer
        Dim nParam As CodeElement

        For Each nParam In nParameters
            cnt = cnt + 1
            Args(cnt).Name = nParam.Name
            If gPutXml Then
                If gLangVB Then
                    Args(cnt).ExtenderCATID = nParam.ExtenderCATID
                End If
                Args(cnt).IsCodeType = nParam.IsCodeType.ToString
            End If

            If cnt = ARGSMAX Then Exit For
        Next
        SetSourceParameters = cnt
    End Function

    ''' <summary>
    ''' Removes the text vsCMAccess from an access enum name, so vsCMAccessPublic becomes Public.
    ''' </summary>
    Private Function SetVsAccess(ByVal AccessName As String) As String
        SetVsAccess = pStrSub(AccessName, "vsCMAccess", "")
    End Function

    ''' <summary>
    ''' Looks for a base-type clause near the top of each recorded class and stores it in
    ''' InheritsStr. SourceData comes ByVal, but ClassData is an array, and arrays are references,
    ''' so the writes reach the caller's table. Blank lines are stepped over; from the tenth line
    ''' on, the first non-blank line without a match ends the search.
    ''' </summary>
    Private Sub SetInheritsData(ByVal SourceData As SOURCEINFO, ByVal EP As EditPoint)
        Dim cnt As Integer
        Dim i As Integer
        Dim Data As String

        For cnt = 1 To SourceData.lCount
            EP.StartOfDocument()
            EP.LineDown(SourceData.ClassData(cnt).StartLine - 1)

            ' Runs EndLine - StartLine times, so a class written on a single line is not scanned
            ' at all.
            For i = 1 To (SourceData.ClassData(cnt).EndLine - SourceData.ClassData(cnt).StartLine)
                Data = EP.GetText(EP.LineLength)
                Data = GetExecLine(Data, True)

                ' A space is put in front so that a line starting with "class" still matches "
                ' class ".
                If Not gLangVB And Not (pIndex(" " & Data, " class ") = 0) And Not (pIndex(Data, ":") = 0) Then
                    SourceData.ClassData(cnt).InheritsStr = VB.Trim(pStrICpy(pStrIrCpy(Data, ":"), "{"))
                    ' In C#, InheritsStr is the text between ":" and "{" on the first line holding
                    ' both the word "class" and ":".
                    Exit For
                ElseIf Data = "" Then
                    EP.LineDown(1)
                Else
                    If (pIndex(Data, S_INHERITS) <> 0) Then
                        ' For VB, the text after "Inherits " is kept; for example, "Inherits Form"
                        ' gives Form.
                        SourceData.ClassData(cnt).InheritsStr = pStrIrCpy(Data, S_INHERITS)
                        Exit For
                    End If

                    If (i < 10) Then
                        EP.LineDown(1)
                    Else
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes one file that lists each class and the records found inside its line range, asking
    ''' Comment.SetAttData about every line. A top-level class or module gets a C_VIN header line
    ''' with name, access, file, base types, full name, start line, kind and doc text. Other records
    ''' are written as tab-separated name, kind, access, full name and the raw record. Class full
    ''' names already written are kept in mClassStr, so a class met again through its enclosing
    ''' class's range is not repeated.
    ''' </summary>
    Private Sub PrintClassInfo(ByVal FileName As String, ByVal SourceData As SOURCEINFO, ByVal Index As String)
        Dim cCnt As Integer = 0
        Dim i As Integer
        Dim j As Integer
        Dim Data As String
        Dim nData As String
        Dim sData As String
        Dim DocStr As String
        Dim AttEndLine As String

        Dim OutFileNum As Short
        Dim mClassStr(ARR_MAX) As String
        OutFileNum = FreeFile()
        ' On an open failure it returns quietly and writes nothing; only PrintSource reports such
        ' a failure.
        If sOpenOutput(mPrjTmpDirName & SourceData.ClassName & "," & FileName & "." & Index, OutFileNum) <> 0 Then Return

        For i = 1 To SourceData.lCount
            For j = SourceData.ClassData(i).StartLine To SourceData.ClassData(i).EndLine
                DocStr = ""
                Data = Comment.SetAttData(j, SourceData, DocStr, AttEndLine, False)
                If Data = "" Then Continue For
                nData = SetDevData(Data, SNN_DATA)

                ' Records whose kind begins with End, MemSub or MemSEnd are left out, so only
                ' opening records are listed.
                If pStrArg1LCmp(SN_END, nData) And pStrArg1LCmp(SN_MEMSUB, nData) And pStrArg1LCmp(SN_MEMSUBEND, nData) Then
                    sData = SetDevData(Data, SNN_FULLNAME)

                    If Not (pArrExist(mClassStr, cCnt, sData)) Then
                        nData = SetDevData(Data, SNN_DATA)
                        If nData = SN_CLASS Or _
                           nData = SN_MODULE Then

                            cCnt = cCnt + 1
                            mClassStr(cCnt) = sData

                            ' A class whose full name, cut at ".", matches no earlier class is top
                            ' level and gets the header line. A nested class matches its enclosing
                            ' class and falls through to the ordinary record line.
                            If Not pArrExist(mClassStr, cCnt - 1, pStrIbCpy(sData, ".")) Then
                                PrintLine(OutFileNum, C_VIN & SetDevData(Data, SNN_NAME) & vbTab _
                                                             & SetDevData(Data, SNN_ACCESS) & vbTab _
                                                             & SourceData.ClassData(i).FileName & vbTab _
                                                             & SourceData.ClassData(i).InheritsStr & vbTab _
                                                             & sData & vbTab _
                                                             & SourceData.ClassData(i).StartLine & vbTab _
                                                             & SourceData.ClassData(i).Data & vbTab _
                                                             & DocStr)
                                Continue For
                            End If
                        End If

                        PrintLine(OutFileNum, SetDevData(Data, SNN_NAME) & vbTab _
                                            & nData & vbTab _
                                            & SetDevData(Data, SNN_ACCESS) & vbTab _
                                            & sData & vbTab _
                                            & Data)
                    End If
                End If
            Next
        Next
        FileClose(OutFileNum)
    End Sub

    ''' <summary>
    ''' Extracts field No from a record. The text after SN_SYSDATA is ended at the first SN_MPARR2
    ''' by GetSyntaxData and split on SN_SEP, with positions given by the SNN_ constants. A position
    ''' beyond the last field returns the unset array slot, which compares equal to "".
    ''' </summary>
    Private Function SetDevData(ByVal LineData As String, ByVal No As Integer) As String
        Dim ARR(ARR_MAX) As String
        Dim sDat As String

        sDat = pStrIrCpy(LineData, SN_SYSDATA)
        sDat = GetSyntaxData(sDat)
        pSplitCount(sDat, SN_SEP, ARR, ARR_MAX)
        SetDevData = ARR(No)
    End Function

    ''' <summary>
    ''' The closing marker is cut off and appended again, so the result always ends with SN_MPARR2.
    ''' </summary>
    Private Function GetSyntaxData(ByVal buf As String) As String
        GetSyntaxData = VB.Trim(pStrICpy(buf, SN_MPARR2) & SN_MPARR2)
    End Function

    ''' <summary>
    ''' Writes the .FNF control listing. PrintFormCtlVarb chooses control fields by their type, then
    ''' PrintFormCtlInfo reads their settings from InitializeComponent. Both arrays are filled from
    ''' index 1 and passed between the two calls.
    ''' </summary>
    Private Sub PrintFormInfo(ByVal EP As EditPoint, ByVal FileName As String, ByVal SourceData As SOURCEINFO)
        Dim CtlVarbs() As String
        Dim CtlTypes() As String
        ReDim CtlVarbs(ARR_MAX)
        ReDim CtlTypes(ARR_MAX)

        Dim CtlVarbsCnt As Integer
        Dim OutFileNum As Short
        OutFileNum = FreeFile()
        If sOpenOutput(mPrjTmpDirName & SourceData.ClassName & "," & FileName & ".FNF", OutFileNum) <> 0 Then Return

        CtlVarbsCnt = PrintFormCtlVarb(SourceData, CtlVarbs, CtlTypes)
        PrintFormCtlInfo(EP, SourceData, OutFileNum, CtlVarbs, CtlTypes, CtlVarbsCnt)
        FileClose(OutFileNum)
    End Sub

    ''' <summary>
    ''' Scans every CnstVarbData slot rather than only the first cCount; empty names are skipped. It
    ''' keeps Variable entries whose type, in upper case, begins with a gTypeForms name; gTypeForms
    ''' is read from index 1 up to its first empty entry. The arrays are ByVal, but as arrays their
    ''' contents reach the caller, and the return is how many entries were stored.
    ''' </summary>
    Private Function PrintFormCtlVarb(ByVal SourceData As SOURCEINFO, ByVal CtlVarbs() As String, ByVal CtlTypes() As String) As Integer
        Dim cnt As Integer
        Dim TypeCnt As Integer
        Dim Length As Integer

        For cnt = 1 To SRCDATAMAX
            If SourceData.CnstVarbData(cnt).Name = "" Then Continue For
            If SourceData.CnstVarbData(cnt).Data <> SN_VARB Then Continue For

            For Length = 1 To UBound(gTypeForms)

                If gTypeForms(Length) = "" Then Exit For
                If Not pStrArg1LCmp(UCase(gTypeForms(Length)), UCase(SourceData.CnstVarbData(cnt).Type)) Then
                    TypeCnt = TypeCnt + 1
                    CtlVarbs(TypeCnt) = SourceData.CnstVarbData(cnt).Name
                    CtlTypes(TypeCnt) = pStrIrCpy(pStrIrCpy(SourceData.CnstVarbData(cnt).Type, "."), ".")
                End If
            Next
        Next
        PrintFormCtlVarb = TypeCnt
    End Function

    Private Sub PrintFormCtlInfo(ByVal EP As EditPoint, ByVal SourceData As SOURCEINFO, ByVal outFileNum As Short, ByVal CtlVarbs() As String, ByVal CtlTypes() As String, ByVal CtlVarbsCnt As Integer)
        Dim cnt As Integer
        Dim i As Integer
        Dim nData As String
        Dim mData(ARR_MAX) As String
        Dim mCnt As Integer
        Dim mStr As String
        Dim mCtlName As String
        Dim mLocation As String
        Dim mSize As String
        Dim mTabIndex As String
        Dim mText As String

        For cnt = 1 To SourceData.fCount
            If Not (SourceData.FuncData(cnt).Name = S_CTLDEFFUNC) Then Continue For
            EP.StartOfDocument()
            EP.LineDown(SourceData.FuncData(cnt).StartLine)

            For i = 1 To SourceData.FuncData(cnt).EndLine - SourceData.FuncData(cnt).StartLine
                nData = EP.GetText(EP.LineLength)
                nData = GetExecLine(nData, True)

                ' In C#, lines holding "{" are passed over. A kept line must start with Me. or
                ' this. and contain "=". " += " is turned into " = " so that event hookups read
                ' like assignments, and in C# the text is cut at ";". For example,
                ' this.button1.Text = "OK"; is stored as button1.Text = "OK".
                If gLangVB Or pIndex(nData, "{") = 0 Then
                    mStr = VB.IIf(gLangVB, S_MEP, S_THISP)

                    If Not pStrArg1LCmp(mStr, nData) And Not (pIndex(nData, "=") = 0) And mCnt < ARR_MAX Then
                        mCnt = mCnt + 1
                        nData = pStrSub(nData, " += ", " = ")
                        mData(mCnt) = pStrIrCpy(nData, mStr)
                        If Not gLangVB Then
                            If Not pStrArg1LTCmp(";", mData(mCnt)) Then
                                mData(mCnt) = VB.Trim(pStrIbCpy(mData(mCnt), ";"))
                            End If
                        End If
                    End If
                End If

                EP.LineDown(1)
            Next
        Next

        For cnt = 1 To CtlVarbsCnt
            mStr = ""
            mText = ""
            mLocation = ""
            mSize = ""
            mTabIndex = ""

            For i = 1 To mCnt
                nData = mData(i)
                ' Prefix tests on the control name plus a property. For Location and Size only the
                ' argument list is kept, so "button1.Location = New System.Drawing.Point(12, 34)"
                ' gives "(12, 34)".
                If Not pStrArg1LCmp(CtlVarbs(cnt) & ".Text = """, nData) Then
                    mText = VB.Trim(pStrIrCpy(nData, "="))
                ElseIf Not pStrArg1LCmp(CtlVarbs(cnt) & ".Location = ", nData) Then
                    mLocation = "(" & pStrIbrCpy(nData, "Point(")
                ElseIf Not pStrArg1LCmp(CtlVarbs(cnt) & ".Size = ", nData) Then
                    mSize = "(" & pStrIbrCpy(nData, "Size(")
                ElseIf Not pStrArg1LCmp(CtlVarbs(cnt) & ".TabIndex = ", nData) Then
                    mTabIndex = VB.Trim(pStrIbrCpy(nData, "="))
                End If
                ' Every assignment to the control is also listed. The text after the name must
                ' begin with ".", which keeps button10's lines out of button1's list, and " = "
                ' becomes a tab, so .Text = "OK" gives Text, a tab, and "OK".
                If Not pStrArg1LCmp(CtlVarbs(cnt), nData) Then
                    mCtlName = VB.Trim(pStrIrCpy(nData, CtlVarbs(cnt)))
                    If Not pStrArg1LCmp(".", mCtlName) Then
                        mCtlName = pStrIrCpy(mCtlName, ".")
                        mStr = mStr & VB.Trim(pStrSub(mCtlName, " = ", vbTab)) & vbCrLf
                    End If
                End If
            Next i

            ' SetDigit blanks Size, Location or TabIndex unless the value is purely numeric.
            Print(outFileNum, C_VIN & CtlVarbs(cnt) & vbTab _
                             & CtlTypes(cnt) & vbTab _
                             & SetDigit(mSize) & vbTab _
                             & SetDigit(mLocation) & vbTab _
                             & SetDigit(mTabIndex) & vbTab _
                             & mText & vbCrLf _
                             & mStr)
        Next
    End Sub

    ''' <summary>
    ''' Returns the value unchanged when nothing is left after removing parentheses, commas, digits,
    ''' dots and spaces; otherwise it returns an empty string. So (12, 34) is kept, while (Me.Width,
    ''' 20) leaves MeWidth and becomes empty. An empty input comes back empty.
    ''' </summary>
    Private Function SetDigit(ByVal DigitData As String) As String
        Dim i As Integer
        SetDigit = DigitData

        SetDigit = pStrSub(DigitData, "(", "")
        SetDigit = pStrSub(SetDigit, ")", "")
        SetDigit = pStrSub(SetDigit, ",", "")
        For i = 0 To 9
            ' Under Option Strict Off, i is converted to its digit text before the substitution.
            SetDigit = pStrgSub(SetDigit, i, "")
        Next i
        SetDigit = pStrSpaCut(pStrgSub(SetDigit, ".", ""))
        If SetDigit = "" Then
            SetDigit = DigitData
        Else
            SetDigit = ""
        End If
    End Function

    ''' <summary>
    ''' Converts one project item and returns False only when PrintSource cannot open its output.
    ''' With no Selection, it just creates an empty FRM or BAS file named from the incoming
    ''' ClassName. A file with no code elements is copied line by line and ClassName is cleared;
    ''' otherwise ClassName comes back as the last class or module found.
    ''' </summary>
    Public Function SourceToTextMain(ByVal nProjectItems As ProjectItem, ByVal FormType As Boolean, ByRef ClassName As String, ByVal WebClassFNameCnt As Integer, ByVal WebClassFName() As String) As Boolean
        Dim FName As String
        Dim EP As EditPoint
        Dim cnt As Integer
        Dim FileExt As String
        Dim SourceData As SOURCEINFO

        FName = nProjectItems.Name

        If nProjectItems.Document.Selection Is Nothing Then
            System.IO.File.Create(mPrjTmpDirName & ClassName + "," & FName & "." & VB.IIf(FormType, FN_FRM, FN_BAS)).Close()
            SourceToTextMain = True
        Else
            EP = nProjectItems.Document.Selection.TopPoint.CreateEditPoint()

            aInitSourceData(SourceData)
            If (nProjectItems.Document.ProjectItem.FileCodeModel.CodeElements.Count = 0) Then

                SourceToTextMain = PrintSource(EP, FName, SourceData, FormType)
                ClassName = ""
                EP = Nothing
            Else
                SetSourceData(nProjectItems.Document.ProjectItem.FileCodeModel.CodeElements, SourceData, ClassName)

                ' Must come before PrintClassInfo, which writes InheritsStr into the class
                ' listing.
                SetInheritsData(SourceData, EP)
                ' Forms, and files whose name part passes the pStriCmp test against Designer, also
                ' get the control listing.
                If (FormType) Or pStriCmp(pStrFileNameIndex(pStrFileBaseName(FName)), "Designer") Then PrintFormInfo(EP, FName, SourceData)

                ' Slot 1 decides: Module gives FN_MNF, and anything else, including no class at
                ' all, gives FN_LNF. A match in the web class list, compared by full path ignoring
                ' case, overrides both with FN_WNF.
                FileExt = VB.IIf(SourceData.ClassData(1).Data = SN_MODULE, FN_MNF, FN_LNF)
                For cnt = 1 To WebClassFNameCnt
                    If UCase(WebClassFName(cnt)) = UCase(nProjectItems.Document.FullName) Then
                        FileExt = FN_WNF
                        Exit For
                    End If
                Next
                PrintClassInfo(FName, SourceData, FileExt)

                SourceToTextMain = PrintSource(EP, FName, SourceData, FormType)
                If (gPutXml) Then
                    PrintXMLSourceData(SourceData, nProjectItems.Properties, FormType)
                End If

                EP = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies the document line by line to the FRM or BAS file. It puts in front of each line the
    ''' record text that Comment.SetAttData returns for it, together with any comment text it
    ''' supplies. Unless IsProgHotCat is true, #If lines go through SetPrepro, and C# attribute
    ''' lines are joined with what follows. Returns False after reporting an open failure, otherwise
    ''' True.
    ''' </summary>
    Private Function PrintSource(ByVal EP As EditPoint, ByVal FileName As String, ByVal SourceData As SOURCEINFO, ByVal FormType As Boolean) As Boolean
        Dim nData As String
        Dim Cnt As Integer
        Dim CmtStr As String
        Dim AddCmt As String
        Dim AttEndLine As String
        Dim LCR As String
        Dim COutCmt As Boolean
        Dim CIncCmt As Boolean
        Dim IsSkip As Boolean
        Dim EndL As Integer

        Dim OutFileNum As Short
        OutFileNum = VB.FreeFile()

        If sOpenOutput(mPrjTmpDirName & SourceData.ClassName & "," & FileName & "." & VB.IIf(FormType, FN_FRM, FN_BAS), OutFileNum) <> 0 Then
            ePutExBoxOK(E_TMPFILEOPEN, mPrjTmpDirName & SourceData.ClassName & "," & FileName & "." & VB.IIf(FormType, FN_FRM, FN_BAS), CStr(Err.Number))
            PrintSource = False
            Exit Function
        End If

        EP.StartOfDocument()

        If SourceData.ClassName <> "" Then
            ' Module header in the classic VB form, naming the class; it is written only when a
            ' class was found.
            PrintLine(OutFileNum, S_ATT_VB_NAME & C_DSQU & SourceData.ClassName & C_DSQU)
        End If

        ' Last line number of the whole text document, taken from the EditPoint's parent.
        EndL = EP.Parent.EndPoint.Line

        COutCmt = False : CIncCmt = False
        For Cnt = 1 To EndL
            CmtStr = ""
            AttEndLine = ""
            IsSkip = False
            nData = EP.GetText(EP.LineLength)

            LCR = Comment.SetAttData(Cnt, SourceData, CmtStr, AttEndLine, True)
            If Not IsProgHotCat() Then
                nData = SetPrepro(nData)

                Dim sLine As String = GetExecLine(nData, False)

                ' Procedure comments are printed on their own ahead of the line, except before a
                ' DllImport attribute line. For other kinds, the text waits in AddCmt and is
                ' appended as a trailing comment, but only when the line has no comment of its
                ' own. AddCmt is cleared only after a line is written.
                If Not (CmtStr = "") Then
                    If SetDevData(LCR, SNN_DATA) = SN_PROC And pIndex(pStrSpaCut(sLine), S_DLLIMPORT) = 0 Then
                        Print(OutFileNum, CmtStr)
                    ElseIf SetDevData(LCR, SNN_DATA) <> SN_PROC And pIndex(nData, C_COMMENT) = 0 Then
                        AddCmt = " " & C_COMMENT2 & CmtStr
                    End If
                End If

                If Not gLangVB Then
                    ' An attribute that opens on this line without closing is printed without a
                    ' line break, and COutCmt is set. The following lines are not written until
                    ' one holding "]" is printed, again without a break.
                    If Not (LCR = "") And Not pStrArg1LCmp("[", sLine) And pIndex(sLine, "]") = 0 Then
                        Print(OutFileNum, LCR & nData)
                        COutCmt = True
                        IsSkip = True
                    ElseIf COutCmt Then
                        If Not pIndex(sLine, "]") = 0 Then
                            Print(OutFileNum, nData)
                            COutCmt = False
                        End If
                        IsSkip = True
                    ElseIf Not (LCR = "") And IsBracket(nData) Then
                        Print(OutFileNum, LCR & nData)
                        CIncCmt = True
                        IsSkip = True
                    Else
                        If CIncCmt Then
                            If (IsBracket(nData) Or sLine = "") Then
                                IsSkip = True
                            ElseIf Not pIndex(SetDevData(LCR, SNN_DATA), SN_END) = 0 Then
                                CIncCmt = False
                                PrintLine(OutFileNum, nData & C_CRLF & LCR)
                                IsSkip = True
                            End If
                        End If
                        If Not IsSkip And Not Trim(nData) = "" Then
                            CIncCmt = False
                        End If
                    End If
                End If
            End If

            If Not IsSkip Then
                ' The record prefix, the line and any held comment, followed on a new line by the
                ' AttEndLine text when SetAttData returned one.
                PrintLine(OutFileNum, LCR & nData & AddCmt & IIf((Not "" = AttEndLine), vbCrLf & AttEndLine, ""))
                AddCmt = ""
            End If

            ' Keeps the EditPoint in step with Cnt, the line number handed to SetAttData.
            EP.LineDown()
        Next
        FileClose(OutFileNum)
        PrintSource = True
    End Function


    ''' <summary>
    ''' True when the line, after double-quoted text goes through pStrWBtNull and comments are cut,
    ''' begins with "[" and ends with "]". The first test only checks that both characters occur
    ''' somewhere.
    ''' </summary>
    Private Function IsBracket(ByVal LineData As String) As Boolean
        If pIndex(LineData, "[") = 0 Or pIndex(LineData, "]") = 0 Then
            IsBracket = False
        Else
            LineData = pStrWBtNull(LineData, """", """")
            LineData = GetExecLine(LineData, True)
            IsBracket = (Not pStrArg1LCmp("[", LineData) And Not pStrArg1LTCmp("]", LineData))
        End If
    End Function

    ''' <summary>
    ''' Strips every parenthesis and the Prepro keyword, then checks, ignoring case, whether only
    ''' True or False is left. Both cases are compared to True, so "#If (False)" becomes "#If False
    ''' = True"; anything else, such as "#If DEBUG", comes back as given.
    ''' </summary>
    Private Function SetPreproExpr(ByVal LineData As String, ByVal Prepro As String) As String
        Dim OrigData As String
        OrigData = LineData

        LineData = pStrgSub(LineData, "(", "")
        LineData = pStrgSub(LineData, ")", "")
        LineData = pStrgSub(LineData, Prepro, "")
        LineData = VB.Trim(LineData)

        If pStrCmpUCase(LineData, S_P_TRUE) Then
            SetPreproExpr = Prepro & "True = True"
        ElseIf pStrCmpUCase(LineData, S_P_FALSE) Then
            SetPreproExpr = Prepro & "False = True"
        Else
            SetPreproExpr = OrigData
        End If
    End Function

    ''' <summary>
    ''' An "#If ... Then" line whose condition is a bare True or False, in parentheses or not, comes
    ''' back rewritten by SetPreproExpr, e.g. "#If (True) Then" as "#If True = True Then". Every other
    ''' line comes back as it came, indentation and trailing comment included.
    ''' </summary>
    Private Function SetPrepro(ByVal LineData As String) As String
        Dim sLine As String
        Dim nIf As Integer
        Dim nThen As Integer

        sLine = GetExecLine(LineData, True)
        ' Only a line whose code starts with "#If " and ends with "Then" goes further.
        If pStrArg1LCmp(S_P_IF, sLine) Or pStrArg1LTCmp(S_P_THEN, sLine) Then
            SetPrepro = LineData
            Exit Function
        End If

        ' The condition runs from "#If " to the first "Then" after it.
        nIf = InStr(LineData, S_P_IF, CompareMethod.Binary)
        nThen = InStr(nIf, LineData, S_P_THEN, CompareMethod.Binary)
        sLine = Mid(LineData, nIf, nThen - nIf)
        ' SetPreproExpr returns its input unchanged when the condition is not a bare True or
        ' False, and this comparison detects exactly that.
        If SetPreproExpr(sLine, S_P_IF) = sLine Then
            SetPrepro = LineData
        Else
            SetPrepro = Left(LineData, nIf - 1) & SetPreproExpr(sLine, S_P_IF) & " " & Mid(LineData, nThen)
        End If
    End Function

    ''' <summary>
    ''' Normalises a line for matching: it is passed through pExpand with 4, trimmed, and its
    ''' comment is cut when StartComment is set or IsComment accepts the line. PrintSource passes
    ''' False; the line scanners in this module pass True.
    ''' </summary>
    Private Function GetExecLine(ByVal LineData As String, Optional ByVal StartComment As Boolean = False) As String
        Dim replaceLine As String
        replaceLine = VB.Trim(pExpand(LineData, 4))

        If IsComment(replaceLine) Or (StartComment) Then
            replaceLine = pStrCutComment(replaceLine)
        End If

        GetExecLine = VB.Trim(replaceLine)
    End Function

    ''' <summary>
    ''' Must run before SetSourceData. It zeroes every count, sizes the tables, and gives slots 1 to
    ''' SRCDATAMAX of each table with inner arrays its own Args or MemberData. Slot 0 is left
    ''' without them, because the counters never use it; CnstVarbData, NamespaceData, ClassData and
    ''' EventCsData have no inner arrays.
    ''' </summary>
    Private Sub aInitSourceData(ByRef SourceData As SOURCEINFO)
        SourceData.fCount = 0
        SourceData.sCount = 0
        SourceData.cCount = 0
        SourceData.eCount = 0
        SourceData.iCount = 0
        SourceData.dCount = 0
        SourceData.vCount = 0
        SourceData.nCount = 0
        SourceData.lCount = 0
        SourceData.tCount = 0

        SourceData.Initialize()

        For i As Short = 1 To SRCDATAMAX
            SourceData.FuncData(i).Initialize()

            SourceData.StructData(i).Initialize()

            SourceData.EnumData(i).Initialize()
            SourceData.InterfaceData(i).Initialize()
            SourceData.DelegateData(i).Initialize()
            SourceData.EventData(i).Initialize()

        Next

        ' Read again for every file, so a change to the ini setting takes effect on the next file
        ' processed.
        mIsDeclareEvent = Not (iGetHdIniFile("DeclareEvent") = S_P_TRUE)
    End Sub
End Module
