' Lets the user pick which project files to process and blanks out the ones left unselected.
' SelectVbpFile copies the caller's 1-based name list into the form, fills the list box with every
' entry selected, and raises the window to topmost. It then shows the dialog modally, unless the
' selection mode says to skip it. The OK and Cancel handlers set the return code, and OK records
' each row's selection into the check array. After the dialog closes, SelectVbpFile turns that
' check array into empty names in the caller's array.
Option Strict Off
Option Explicit On 
Friend Class SelProj
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds HdLib.IDOK or HdLib.IDCANCEL, and SelectVbpFile returns this value.
    ''' </summary>
    Private mSelProjReturn As Integer
    Private mProjectFileCount As Short
    Private mProjectFileList() As String
    ''' <summary>
    ''' One flag per file, 1-based like the list. Every flag starts True and is rewritten when OK is
    ''' pressed.
    ''' </summary>
    Private mProjectFileCheck() As Boolean


    Private Sub cmdAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAll.Click
        Dim I As Short

        ' すべて選択の実行

        For I = 1 To lstProject.Items.Count
            ' List rows are 0-based while the arrays are 1-based, so row I-1 shows file I.
            lstProject.SetSelected(I - 1, True)
        Next 
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        mSelProjReturn = HdLib.IDCANCEL
		Me.Close()
    End Sub

    Private Sub cmdNothing_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNothing.Click
        Dim I As Short

        ' すべて非選択の実行

        For I = 1 To lstProject.Items.Count
            lstProject.SetSelected(I - 1, False)
        Next 
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim I As Short
        Dim Find As Boolean

        mSelProjReturn = HdLib.IDOK

        Find = False
        For I = 1 To lstProject.Items.Count
            ' Every file gets a fresh True or False from its row here.
            mProjectFileCheck(I) = lstProject.GetSelected(I - 1)
            If lstProject.GetSelected(I - 1) Then
                Find = True
            End If
        Next 

        If Not Find Then

            ' With nothing selected the dialog stays open; only Cancel or a selection closes it.
            ' Closing it from its close box then counts as Cancel.
            mSelProjReturn = HdLib.IDCANCEL
            Exit Sub

        End If

        Me.Close()
    End Sub

    Private Sub SelProj_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        SetFrmLabel(Me, "SelProj")
        SetCtlLabel(lblSelectDoc, "lblSelectDoc")

    End Sub

    Public Function SelectVbpFile(ByVal ProjectFileCount As Short, ByRef ProjectFileList() As String) As Short
        Dim I As Short


        ' 選択ﾀﾞｲｱﾛｸﾞを表示します。


        mProjectFileCount = ProjectFileCount
        ' ReDim with n+1 gives indices 0 to n+1, but only 1 to n are used.
        ReDim mProjectFileList(mProjectFileCount + 1)
        ReDim mProjectFileCheck(mProjectFileCount + 1)


        ' プロジェクトファイル名の設定します。

        For I = 1 To mProjectFileCount
            mProjectFileList(I) = ProjectFileList(I)
            mProjectFileCheck(I) = True
        Next 

        ' リストボックスへ設定します。

        lstProject.Items.Clear()

        For I = 1 To mProjectFileCount
            lstProject.Items.Add(mProjectFileList(I))
            lstProject.SetSelected(I - 1, True)
        Next 

        lstProject.SelectedIndex = 0

        ' ハンドルを一番前にする

        SetWindowPos(DefInstance.Handle.ToInt32(), HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)

        ' A nonzero mode skips the dialog and reports OK with every file still checked.
        If mCheckExecStat(X_SELECTION) = 0 Then

            ' ﾃﾞｨｱﾛｸﾞフォーム表示

            DefInstance.ShowDialog()

        Else

            ' デフォルト設定

            mSelProjReturn = HdLib.IDOK

        End If

        ' For example, with three files and the second unselected, ProjectFileList(2) becomes ""
        ' and the other two keep their names. On Cancel the caller's list is left unchanged.
        If mSelProjReturn = HdLib.IDOK Then

            For I = 1 To mProjectFileCount
                If Not mProjectFileCheck(I) Then
                    ProjectFileList(I) = ""
                End If
            Next 

        End If

        SelectVbpFile = mSelProjReturn

    End Function
End Class
