' Builds an XML description of a Visual Studio project from the EnvDTE automation model and saves
' it to disk. PrintXMLFile must run first: it creates the document in mMakeXML with a DTE root,
' writes project properties, references, web references, imports and configurations, and keeps the
' ProjectItems element in mCodeRootEmt and the project name in mProjectName. PrintXMLSourceData is
' then called per source item to append a ProjectItem holding the parsed code elements of a
' SourceToText.SOURCEINFO record. PrintXMLFileEnd saves the document under gDocDir and releases
' it. Every element is produced through mkElement or mkElementAtt, which append each new child to
' its parent as it is made.
Option Strict Off
Imports System
Imports System.IO
Imports System.Xml
Imports EnvDTE
Imports VSLangProj
Imports System.Windows.Forms

Module XML
    Private Const SN_NAME As String = "Name"
    Private Const SN_CODE As String = "Code"
    Private Const SN_MEMBER As String = "Member"
    Private Const SN_PARAMETER As String = "Parameter"
    Private Const SN_FUNCTION As String = "Function"
    Private Const SN_PROPERTY As String = "Property"
    Private Const SN_PROPERTIES As String = "Properties"
    ''' <summary>
    ''' Suffix added to a type word to form a container name, such as CodeStructs or EnumMembers.
    ''' </summary>
    Private Const SN_S = "s"

    Private mMakeXML As XmlDocument     'MakeXML XMLファイルオブジェクト
    ''' <summary>
    ''' PrintXMLFile sets this to the ProjectItems element, and PrintXMLSourceData appends every
    ''' ProjectItem here, so it stays Nothing until PrintXMLFile has run.
    ''' </summary>
    Private mCodeRootEmt As XmlElement  'Root要素オブジェクト
    Private mProjectName As String      'プロジェクト名

    ''' <summary>
    ''' Starts a new document on each call, replacing any earlier one in mMakeXML. It returns the
    ''' document with the declaration as the first node and a single DTE root whose Name attribute
    ''' is the project's FullName.
    ''' </summary>
    Private Function PrintXMLFileInit(ByVal nProject As EnvDTE.Project) As XmlDocument
        Dim xmlDeclaration As XmlDeclaration
        Dim rootElement As XmlElement

        ' Kept for the image file names that PrintXMLSourceData builds later.
        mProjectName = nProject.Name
        'MakeXML XMLファイルオブジェクトを生成
        mMakeXML = New XmlDocument
        'xmlバージョン/格納文字コードの定義部を生成
        xmlDeclaration = mMakeXML.CreateXmlDeclaration( _
                                 iGetLgIniFile("mXmlTagData.DtXmlVersion"),
                                 iGetLgIniFile("mXmlTagData.DtEncoding"), Nothing)
        '定義部をXMLファイルオブジェクトの最初の位置に追加 
        mMakeXML.AppendChild(xmlDeclaration)
        '要素オブジェクトを生成（必ず1つが要素オブジェクト かつ 最上位）
        rootElement = mMakeXML.CreateElement("DTE")
        '要素オブジェクトをXMLファイルに追加 
        mMakeXML.AppendChild(rootElement)
        'Rootオブジェクトに全てのプロジェクトアイテムの属性を定義
        mMakeXML.DocumentElement.SetAttribute(SN_NAME, nProject.FullName)
        'プロジェクト情報が記載されたXMLファイルオブジェクトを返す
        Return mMakeXML

    End Function

    ''' <summary>
    ''' Falls back to the PUTTEXTDOCDIR setting when gDocDir is empty, and creates the folder when
    ''' sFileAccess does not report a directory. If creation fails, it returns without saving and
    ''' leaves mMakeXML in place. After a save, mMakeXML is Nothing, so each call needs a preceding
    ''' PrintXMLFile.
    ''' </summary>
    Public Sub PrintXMLFileEnd(ByVal XMLFileName As String)
        '書き出し先のフォルダが存在しない場合にフォルダを作成する 
        If gDocDir = "" Then
            gDocDir = iGetHdIniFile("PUTTEXTDOCDIR")
        End If

        If sFileAccess(gDocDir) <> ATTR_DIRECTORY Then
            If sMkDir(gDocDir) <> NORMAL_CODE Then
                Exit Sub
            End If
        End If

        '生成したXMLファイルをファイル出力する
        mMakeXML.Save(gDocDir + "\" + XMLFileName)
        mMakeXML = Nothing

    End Sub

    ''' <summary>
    ''' Returns True whenever it returns normally. Errors inside the project walk are absorbed by
    ''' PrintXMLDTE, so a partly written project section still yields True.
    ''' </summary>
    Public Function PrintXMLFile(ByVal applicationObject As DTE, ByVal nProject As EnvDTE.Project) As Boolean
        Dim nXmlDoc As XmlDocument
        'EnvDTEオブジェクトをXMLファイルオブジェクトに格納する処理を行う 
        nXmlDoc = PrintXMLFileInit(nProject)
        'プロジェクトアイテムの定義を行う 
        mCodeRootEmt = PrintXMLDTE(applicationObject, nXmlDoc.DocumentElement, nProject)
        PrintXMLFile = True

    End Function

    ''' <summary>
    ''' On Error Resume Next here also catches errors raised inside PrintXMLDTEProject. Such an
    ''' error abandons the rest of that routine, but the ProjectItems element is still created and
    ''' returned as the parent for PrintXMLSourceData.
    ''' </summary>
    Private Function PrintXMLDTE(ByVal applicationObject As DTE, ByVal ProjectEmt As XmlElement, ByVal nProject As EnvDTE.Project) As XmlElement
        On Error Resume Next
        'プロジェクト情報（プロジェクト名/プロジェクトパスのプロパティ）を書き込む 
        PrintXMLDTEProject(ProjectEmt, nProject)
        PrintXMLDTE = mkElement(ProjectEmt, "ProjectItems")

    End Function

    ''' <summary>
    ''' Writes, in this order, ProjectProperties, References, the optional WebReferencesFolder,
    ''' Imports and Configurations under the DTE root.
    ''' </summary>
    Private Sub PrintXMLDTEProject(ByVal ProjectEmt As XmlElement, ByVal nProject As EnvDTE.Project)
        Dim sProjectEmt As XmlElement
        Dim sSubEmt As XmlElement
        Dim STEmt As XmlElement
        Dim nreference As Reference
        Dim i As Integer
        Dim config As Configuration
        Dim vsproj As VSLangProj.VSProject
        Dim confEmt As XmlElement
        Dim outEmt As XmlElement
        Dim filesEmt As XmlElement
        Dim oGroup As OutputGroup
        'プロジェクトのプロパティ情報を書き込む 
        PrintXMLProperties(ProjectEmt, nProject.Properties, "ProjectProperties")

        '参照設定
        sProjectEmt = mkElement(ProjectEmt, "References")

        ' nProject.Object is late bound under Option Strict Off. Each reference becomes a
        ' Reference element with a Name attribute and its details as child elements; empty values
        ' give empty elements.
        For Each nreference In nProject.Object.References
            STEmt = mkElementAtt(sProjectEmt, "Reference", SN_NAME, nreference.Name)
            mkElement(STEmt, "Type", nreference.Type.ToString)
            mkElement(STEmt, "Version", nreference.Version)
            mkElement(STEmt, "Path", nreference.Path)
            mkElement(STEmt, "Description", nreference.Description)
            mkElement(STEmt, "BuildNumber", nreference.BuildNumber.ToString)
            mkElement(STEmt, "StrongName", nreference.StrongName.ToString)
            STEmt = Nothing
        Next
        sProjectEmt = Nothing

        PrintXMLWebData(ProjectEmt, nProject)

        'Import
        sProjectEmt = mkElement(ProjectEmt, "Imports")
        vsproj = CType(nProject.Object, VSLangProj.VSProject)
        ' The Imports collection is indexed from 1, so the loop runs from 1 to Count.
        For i = 1 To (vsproj.Imports.Count)
            mkElementAtt(sProjectEmt, "Import", SN_NAME, (vsproj.Imports.Item(i)).ToString)
        Next
        sProjectEmt = Nothing

        'Configration
        sProjectEmt = mkElement(ProjectEmt, "Configurations")

        ' Each configuration becomes a Configuration element carrying its properties and an
        ' OutputGroups list, and every output group lists its files.
        For Each config In nProject.ConfigurationManager
            confEmt = mkElementAtt(sProjectEmt, "Configuration", "ConfigurationName", config.ConfigurationName)
            PrintXMLProperties(confEmt, config.Properties, "ConfigurationProperties")
            outEmt = mkElement(confEmt, "OutputGroups")

            For Each oGroup In config.OutputGroups
                STEmt = mkElementAtt(outEmt, "OutputGroup", "DisplayName", oGroup.DisplayName)
                mkElement(STEmt, "Description", oGroup.Description)
                mkElement(STEmt, "CanonicalName", oGroup.CanonicalName)
                filesEmt = mkElement(STEmt, "Files")

                ' FileNames and FileURLs are read with the same zero-based index, so each File
                ' element pairs a name with the URL at the same position. A FileCount of 0 gives
                ' an empty Files element.
                For i = 0 To (oGroup.FileCount - 1)
                    sSubEmt = mkElementAtt(filesEmt, "File", SN_NAME, (oGroup.FileNames(i)).ToString)
                    mkElement(sSubEmt, "FileURLs", oGroup.FileURLs(i).ToString)
                    sSubEmt = Nothing
                Next
                filesEmt = Nothing
                STEmt = Nothing
            Next
            outEmt = Nothing
        Next
        sProjectEmt = Nothing

    End Sub
 
    ''' <summary>
    ''' Writes nothing when the project has no web references folder. Otherwise each web reference
    ''' becomes a WebReferenceProperties element named after the item, with a WebFiles child that
    ''' holds one WebFile properties element per file inside it.
    ''' </summary>
    Private Sub PrintXMLWebData(ByVal ProjectEmt As XmlElement, ByVal nProject As EnvDTE.Project)
        Dim sProjectEmt As XmlElement
        Dim sSubEmt As XmlElement
        Dim webFolderItem As EnvDTE.ProjectItem
        Dim webReferenceItem As EnvDTE.ProjectItem
        Dim webFileItem As EnvDTE.ProjectItem

        webFolderItem = CType(nProject.Object, VSLangProj.VSProject).WebReferencesFolder

        If webFolderItem Is Nothing Then
            Exit Sub
        End If

        sProjectEmt = mkElement(ProjectEmt, "WebReferencesFolder")

        For Each webReferenceItem In webFolderItem.ProjectItems
            ' PrintXMLProperties returns the element it created, so WebFiles is nested inside that
            ' web reference's properties element rather than beside it.
            sSubEmt = mkElement(PrintXMLProperties(sProjectEmt, webReferenceItem.Properties, "WebReferenceProperties", SN_NAME, webReferenceItem.Name), "WebFiles")

            For Each webFileItem In webReferenceItem.ProjectItems
                PrintXMLProperties(sSubEmt, webFileItem.Properties, "WebFile", SN_NAME, webFileItem.Name)
            Next
            sSubEmt = Nothing
        Next
        sProjectEmt = Nothing
    End Sub


    ''' <summary>
    ''' Reads a property page from the DTE by category Prop1 and page Prop2, and writes it as a
    ''' PropertyName element.
    ''' </summary>
    Private Sub PrintXMLPropertyArgs(ByVal ProjectEmt As XmlElement, ByVal PropertyName As String, ByVal applicationObject As DTE, ByVal Prop1 As String, ByVal Prop2 As String)
        Dim nProperties As EnvDTE.Properties
        nProperties = applicationObject.Properties(Prop1, Prop2)
        Call PrintXMLProperties(ProjectEmt, nProperties, PropertyName)

    End Sub

    ''' <summary>
    ''' Creates one PropertyName element, setting the optional attribute only when sAttribute is not
    ''' empty. It adds one child per property whose Value is not Nothing, named after the property
    ''' and holding Value.ToString; for example, a property Name with value App gives an element
    ''' Name with text App. On Error Resume Next keeps an error on one property from ending the
    ''' loop. The created element is returned so callers can nest more under it.
    ''' </summary>
    Private Function PrintXMLProperties(ByVal ProjectEmt As XmlElement, ByVal nProperties As EnvDTE.Properties, ByVal PropertyName As String, Optional ByRef sAttribute As String = "", Optional ByRef sAttributeValue As String = "") As XmlElement
        On Error Resume Next
        Dim nProperty As EnvDTE.Property
        Dim sProjectEmt As XmlElement

        sProjectEmt = mkElementAtt(ProjectEmt, PropertyName, sAttribute, sAttributeValue)

        For Each nProperty In nProperties
            If Not nProperty.Value Is Nothing Then
                Call mkElement(sProjectEmt, nProperty.Name(), nProperty.Value.ToString)
            End If
        Next

        PrintXMLProperties = sProjectEmt
    End Function


    ''' <summary>
    ''' Appends one ProjectItem, named by SourceData.FullName, under mCodeRootEmt, so PrintXMLFile
    ''' must have run first. Sections come in a fixed order: CodeNamespaces, CodeStructs,
    ''' CodeInterfaces, CodeClasses, CodeEnums, CodeVariables, CodeDelegates, CodeProperties,
    ''' CodeFunctions, CodeEvents. Each SOURCEINFO array is read from index 1 up to its matching
    ''' count field.
    ''' </summary>
    Public Sub PrintXMLSourceData(ByVal SourceData As SourceToText.SOURCEINFO, ByVal nProperties As EnvDTE.Properties, ByVal FormType As Boolean)
        Dim sumItemEmt As XmlElement
        Dim codeElementEmt As XmlElement
        Dim sumEmt As XmlElement
        Dim subEmt As XmlElement
        Dim i As Integer

        sumItemEmt = mkElementAtt(mCodeRootEmt, "ProjectItem", SN_NAME, SourceData.FullName)

        'フォームイメージファイル名
        If FormType Then
            ' For a form in project App with class Form1 and file Form1.vb, the name becomes
            ' App_Img\Form1,Form1.vb.BMP.
            Call mkElement(sumItemEmt, "ImageFileName", mProjectName + "_Img\" + SourceData.ClassName + "," + SourceData.FileName + ".BMP")
        End If

        'プロジェクトアイテムプロパティ情報
        Call PrintXMLProperties(sumItemEmt, nProperties, "ProjectItemProperties")

        'コード情報の定義を行う 
        codeElementEmt = mkElement(sumItemEmt, "CodeElement")

        '名前空間
        sumEmt = mkElement(codeElementEmt, "CodeNamespaces")

        ' NamespaceData is read up to nCount; a count of 0 leaves an empty CodeNamespaces element.
        For i = 1 To SourceData.nCount
            subEmt = mkElementAtt(sumEmt, "CodeNamespace", SN_NAME, SourceData.NamespaceData(i).Name)
            mkElement(subEmt, "Data", SourceData.NamespaceData(i).Data)
            mkElement(subEmt, "FullName", SourceData.NamespaceData(i).FullName)
            '名前空間で定義されているデータ数（名称 + タブの数だけ増やしていく）
            mkElement(subEmt, "MemberCount", SourceData.NamespaceData(i).MemberCount)
            '開始行
            mkElement(subEmt, "StartLine", CStr(SourceData.NamespaceData(i).StartLine))
            '終了行 
            mkElement(subEmt, "EndLine", CStr(SourceData.NamespaceData(i).EndLine))
            'ドキュメントコメント 
            mkElement(subEmt, "Comment", SourceData.NamespaceData(i).Comment)
            '拡張情報 
            mkElement(subEmt, "ExtenderCATID", SourceData.NamespaceData(i).ExtenderCATID)
            'コードタイプであるかどうか
            mkElement(subEmt, "IsCodeType", SourceData.NamespaceData(i).IsCodeType)
            '定義開始位置 
            mkElement(subEmt, "InfoLocation", SourceData.NamespaceData(i).InfoLocation)
            '種別（列挙体で定義）
            mkElement(subEmt, "Kind", SourceData.NamespaceData(i).Kind)
            subEmt = Nothing
        Next
        sumEmt = Nothing

        '構造体 
        Call PrintXMLSourceStruct(SourceData.StructData, SourceData.sCount, "Struct", codeElementEmt)

        'インターフェース
        Call PrintXMLSourceStruct(SourceData.InterfaceData, SourceData.iCount, "Interface", codeElementEmt)

        'クラス
        sumEmt = mkElement(codeElementEmt, "CodeClasses")

        ' ClassData runs from 1 to lCount.
        For i = 1 To SourceData.lCount
            subEmt = mkElementAtt(sumEmt, "CodeClass", SN_NAME, SourceData.ClassData(i).Name)
            mkElement(subEmt, "Access", SourceData.ClassData(i).Access)
            mkElement(subEmt, "Data", SourceData.ClassData(i).Data)
            mkElement(subEmt, "FullName", SourceData.ClassData(i).FullName)
            mkElement(subEmt, "FileName", SourceData.ClassData(i).FileName)
            mkElement(subEmt, "MemberCount", SourceData.ClassData(i).MemberCount)
            mkElement(subEmt, "StartLine", CStr(SourceData.ClassData(i).StartLine))
            mkElement(subEmt, "EndLine", CStr(SourceData.ClassData(i).EndLine))
            mkElement(subEmt, "Comment", SourceData.ClassData(i).Comment)
            mkElement(subEmt, "DocComment", SourceData.ClassData(i).DocComment)
            mkElement(subEmt, "ExtenderCATID", SourceData.ClassData(i).ExtenderCATID)
            mkElement(subEmt, "InfoLocation", SourceData.ClassData(i).InfoLocation)
            mkElement(subEmt, "IsAbstract", SourceData.ClassData(i).IsAbstract)
            mkElement(subEmt, "IsCodeType", SourceData.ClassData(i).IsCodeType)
            subEmt = Nothing
        Next
        sumEmt = Nothing

        '列挙子
        Call PrintXMLSourceStruct(SourceData.EnumData, SourceData.eCount, "Enum", codeElementEmt)

        '定数・変数
        sumEmt = mkElement(codeElementEmt, "CodeVariables")

        ' CnstVarbData runs from 1 to cCount.
        For i = 1 To SourceData.cCount
            subEmt = mkElementAtt(sumEmt, "CodeVariable", SN_NAME, SourceData.CnstVarbData(i).Name)
            mkElement(subEmt, "Access", SourceData.CnstVarbData(i).Access)
            mkElement(subEmt, "Data", SourceData.CnstVarbData(i).Data)
            mkElement(subEmt, "FullName", SourceData.CnstVarbData(i).FullName)
            mkElement(subEmt, "StartLine", CStr(SourceData.CnstVarbData(i).StartLine))
            mkElement(subEmt, "EndLine", CStr(SourceData.CnstVarbData(i).EndLine))
            mkElement(subEmt, "InitExpression", SourceData.CnstVarbData(i).InitExpression)
            mkElement(subEmt, "Kind", SourceData.CnstVarbData(i).Kind)
            mkElement(subEmt, "InfoLocation", SourceData.CnstVarbData(i).InfoLocation)
            mkElement(subEmt, "DocComment", SourceData.CnstVarbData(i).DocComment)
            mkElement(subEmt, "Comment", SourceData.CnstVarbData(i).Comment)
            mkElement(subEmt, "ExtenderCATID", SourceData.CnstVarbData(i).ExtenderCATID)
            mkElement(subEmt, "IsCodeType", SourceData.CnstVarbData(i).IsCodeType)
            mkElement(subEmt, "IsShared", SourceData.CnstVarbData(i).IsShared)
            subEmt = Nothing
        Next
        sumEmt = Nothing

        'デリゲート
        Call PrintXMLSourceFuncData(SourceData.DelegateData, SourceData.dCount, "Delegate", codeElementEmt)

        'プロパティ
        Call PrintXMLSourceFuncData(SourceData.FuncData, SourceData.fCount, SN_PROPERTY, codeElementEmt)

        'ファンクション・メソッド
        Call PrintXMLSourceFuncData(SourceData.FuncData, SourceData.fCount, SN_FUNCTION, codeElementEmt)

        'イベント
        Call PrintXMLSourceFuncData(SourceData.EventData, SourceData.vCount, "Event", codeElementEmt)

    End Sub


    ''' <summary>
    ''' Writes a container named Code plus the plural of FuncType, with one Code-plus-FuncType child
    ''' per entry. For example, Delegate gives CodeDelegates holding CodeDelegate elements, and
    ''' Property gives CodeProperties. PrintXMLSourceData passes the same FuncData array for both
    ''' Property and Function, and the Data filter below splits it. The Property pass keeps only
    ''' entries whose Data equals SN_PROP, and the Function pass keeps all the others.
    ''' </summary>
    Private Sub PrintXMLSourceFuncData(ByRef FuncData() As SourceToText.FUNCINFO, ByVal fCount As Integer, ByVal FuncType As String, ByVal CodeElementEmt As XmlElement)
        Dim sumEmt As XmlElement
        Dim subEmt As XmlElement
        Dim setText As String
        Dim FuncCode As String
        Dim i As Integer
        ' Property takes the irregular plural Properties; every other type just gains an s.
        setText = IIf(FuncType = SN_PROPERTY, SN_PROPERTIES, FuncType + SN_S)

        FuncCode = SN_CODE + setText
        sumEmt = mkElement(CodeElementEmt, FuncCode)

        For i = 1 To fCount
            'プロパティのときはデータがProp以外は回さない
            If FuncType = SN_PROPERTY And FuncData(i).Data <> SN_PROP Then GoTo GoNext
            'ファンクション・メソッドのときはデータがPropのものは回さない。
            If FuncType = SN_FUNCTION And FuncData(i).Data = SN_PROP Then GoTo GoNext

            subEmt = mkElementAtt(sumEmt, SN_CODE + FuncType, SN_NAME, FuncData(i).Name)
            mkElement(subEmt, "Access", FuncData(i).Access)
            mkElement(subEmt, "Data", FuncData(i).Data)
            mkElement(subEmt, "FullName", FuncData(i).FullName)
            mkElement(subEmt, "Type", FuncData(i).Type)
            mkElement(subEmt, "StartLine", CStr(FuncData(i).StartLine))
            mkElement(subEmt, "EndLine", CStr(FuncData(i).EndLine))

            ' Parameter lists are named from FuncType, for example FunctionParameters with
            ' FunctionParameter children.
            Call PrintXMLFuncArgs(subEmt, FuncData(i).Args, FuncData(i).ArgCount, FuncType + "Parameters", FuncType + SN_PARAMETER)

            mkElement(subEmt, "IsOverloaded", FuncData(i).IsOverloaded)
            mkElement(subEmt, "IsShared", FuncData(i).IsShared)
            mkElement(subEmt, "IsCodeType", FuncData(i).IsCodeType)
            mkElement(subEmt, "CanOverride", FuncData(i).CanOverride)
            mkElement(subEmt, "DocComment", FuncData(i).DocComment)
            mkElement(subEmt, "Comment", FuncData(i).Comment)
            mkElement(subEmt, "AsFullName", FuncData(i).AsFullName)
            mkElement(subEmt, "ExtenderCATID", FuncData(i).ExtenderCATID)
            mkElement(subEmt, "InfoLocation", FuncData(i).InfoLocation)
            subEmt = Nothing

' Filtered entries jump here, so they add no element to the container.
GoNext:
        Next
        sumEmt = Nothing

    End Sub

    ''' <summary>
    ''' Serves structs, interfaces and enums. For example, StructType Enum gives CodeEnums holding
    ''' CodeEnum elements, each with an EnumMembers list of EnumMember children. Entries run from
    ''' index 1 to sCount, and members from 1 to each entry's MemberCount.
    ''' </summary>
    Private Sub PrintXMLSourceStruct(ByRef StructData() As SourceToText.STRUCTINFO, ByVal sCount As Integer, ByVal StructType As String, ByVal CodeElementEmt As XmlElement)
        Dim sumEmt As XmlElement
        Dim subEmt As XmlElement
        Dim sumMemEmt As XmlElement
        Dim subMemEmt As XmlElement
        Dim i As Integer
        Dim j As Integer

        sumEmt = mkElement(CodeElementEmt, SN_CODE + StructType + SN_S)

        For i = 1 To sCount
            subEmt = mkElementAtt(sumEmt, SN_CODE + StructType, SN_NAME, StructData(i).Name)
            mkElement(subEmt, "Data", StructData(i).Data)
            mkElement(subEmt, "FullName", StructData(i).FullName)
            mkElement(subEmt, "Access", StructData(i).Access)
            mkElement(subEmt, "StartLine", CStr(StructData(i).StartLine))
            mkElement(subEmt, "EndLine", CStr(StructData(i).EndLine))
            mkElement(subEmt, "Comment", StructData(i).Comment)
            mkElement(subEmt, "DocComment", StructData(i).DocComment)
            mkElement(subEmt, "ExtenderCATID", StructData(i).ExtenderCATID)
            mkElement(subEmt, "Kind", StructData(i).Kind)


            sumMemEmt = mkElement(subEmt, StructType + SN_MEMBER + SN_S)

            For j = 1 To StructData(i).MemberCount
                subMemEmt = mkElementAtt(sumMemEmt, StructType + SN_MEMBER, SN_NAME, StructData(i).MemberData(j).Name)
                ' Member line numbers come from XStartLine and XEndLine.
                mkElement(subMemEmt, "StartLine", CStr(StructData(i).MemberData(j).XStartLine))
                mkElement(subMemEmt, "EndLine", CStr(StructData(i).MemberData(j).XEndLine))
                mkElement(subMemEmt, "ExtenderCATID", StructData(i).MemberData(j).ExtenderCATID)
                mkElement(subMemEmt, "FullName", StructData(i).MemberData(j).FullName)
                subMemEmt = Nothing

            Next
            sumMemEmt = Nothing
            subEmt = Nothing
        Next
        sumEmt = Nothing

    End Sub

    ''' <summary>
    ''' Parameters are written only as named elements, from index 1 to ArgCount; an ArgCount of 0
    ''' leaves an empty parent element.
    ''' </summary>
    Private Sub PrintXMLFuncArgs(ByVal CodeEmt As XmlElement, ByVal Args() As SourceToText.ARGSINFO, ByVal ArgCount As Integer, ByVal ParentName As String, ByVal ChildName As String)
        Dim subArgs As XmlElement
        Dim i As Integer

        subArgs = mkElement(CodeEmt, ParentName)

        For i = 1 To ArgCount
            mkElementAtt(subArgs, ChildName, SN_NAME, Args(i).Name)
        Next
        subArgs = Nothing

    End Sub

    ''' <summary>
    ''' Creates the element in the parent's own document and sets the attribute only when a name is
    ''' given. It then appends the element to the parent and returns it for further nesting.
    ''' </summary>
    Private Function mkElementAtt(ByRef ParentEmt As XmlElement, ByVal sElement As String, Optional ByVal sAttribute As String = "", Optional ByVal sAttributeValue As String = "", Optional ByVal sNameSpace As String = "") As XmlElement

        Dim nElement As XmlElement
        nElement = ParentEmt.OwnerDocument.CreateElement(sElement)
        If sAttribute <> "" Then nElement.SetAttribute(sAttribute, sAttributeValue)
        ParentEmt.AppendChild(nElement)

        Return nElement
    End Function
    ''' <summary>
    ''' An empty sText adds no text node, so the element is written empty rather than with an empty
    ''' text child.
    ''' </summary>
    Private Function mkElement(ByRef ParentEmt As XmlElement, ByRef sElement As String, Optional ByVal sText As String = "") As XmlElement
        Dim nElement As XmlElement
        Dim nTextNode As XmlText

        nElement = ParentEmt.OwnerDocument.CreateElement(sElement)

        If sText <> "" Then
            nTextNode = ParentEmt.OwnerDocument.CreateTextNode(sText)
            nElement.AppendChild(nTextNode)
            nTextNode = Nothing

        End If

        ParentEmt.AppendChild(nElement)
        Return nElement

    End Function
    ''' <summary>
    ''' Appends an XML comment node as the last child of ParentEmt.
    ''' </summary>
    Private Sub mkComment(ByRef ParentEmt As XmlElement, ByVal sComment As String)
        ParentEmt.AppendChild(ParentEmt.OwnerDocument.CreateComment(sComment))

    End Sub
End Module
