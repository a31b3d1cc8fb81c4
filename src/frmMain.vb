' Runs the autofiler's main window. It restores checkbox options from per-user application
' settings, then fills a control grid with one row for each company database listed on a main
' server and, when one is set, a second server. Column 5 of each row holds that company's
' connection string, which also keys the row's saved user and doc-control choices, so
' LoadControlGrid must fill the grid before GetFileAllList or SaveSettings read it.
' Double-clicking a row edits its choices in a dialog, after which SaveSettings writes every row
' back and rebuilds the shared FileAllList.
Imports System.IO
Imports System.Data.SqlClient

Public Class frmMain
    Dim mstrHost As String
    Dim mstrOtherHost As String
    Dim mlplCnnStrMain As String = ""
    ''' <summary>
    ''' Stays empty unless an other host is configured, and LoadControlGrid skips the second server
    ''' query while it is empty.
    ''' </summary>
    Dim mlplCnnStrOther As String = ""
    Dim mstrMode As String
    Dim mstrLicServer As String
    Dim mstrLicServerOther As String
    ''' <summary>
    ''' Scratch value that holds only the name of the grid row currently being added.
    ''' </summary>
    Dim mstrDatabase As String

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each option follows this pattern. A missing value stores the default (1 for in and out,
        ' 0 for the rest) and leaves the checkbox in its designer state for this run. A stored 1
        ' checks the box, and any other number, including 2 from an indeterminate CheckState,
        ' clears it.
        If GetSetting("Evolution Autofiler", "checkboxes", "chkin") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkin", 1)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkin")) = 1 Then
            chkIn.Checked = True
        Else
            chkIn.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkout") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkout", 1)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkout")) = 1 Then
            chkOut.Checked = True
        Else
            chkOut.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkmin") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkmin", 0)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkmin")) = 1 Then
            chkMin.Checked = True
        Else
            chkMin.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkrunonstartup") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkrunonstartup", 0)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkrunonstartup")) = 1 Then
            chkRunOnStartup.Checked = True
        Else
            chkRunOnStartup.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkaction") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkaction", 0)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkaction")) = 1 Then
            chkAction.Checked = True
        Else
            chkAction.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkrefonly") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkrefonly", 0)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkrefonly")) = 1 Then
            chkRefOnly.Checked = True
        Else
            chkRefOnly.Checked = False
        End If

        If GetSetting("Evolution Autofiler", "checkboxes", "chkmovefiledsent") = vbNullString Then
            SaveSetting("Evolution Autofiler", "checkboxes", "chkmovefiledsent", 0)
        ElseIf CDbl(GetSetting("Evolution Autofiler", "checkboxes", "chkmovefiledsent")) = 1 Then
            chkMoveFiledSent.Checked = True
        Else
            chkMoveFiledSent.Checked = False
        End If

        ' The grid must be filled before GetFileAllList, which builds its list from the grid rows.
        LoadControlGrid()

        'Set FileAll mode for 3rd party emails
        FileAllList = GetFileAllList()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch. It reads the company list from each server, adds one row per
    ''' company, and then overlays any choices saved under that row's connection string.
    ''' </summary>
    Private Sub LoadControlGrid()

        Dim strParentEmailManagerPath As String
        Dim strUserCode As String
        Dim strUserName As String
        Dim intDocControl As Integer
        Dim strPathArray() As String
        Dim fileAllMode As Boolean
        Dim strEmailFilerPath As String

        mstrMode = GetSetting("Logical Office Evolution", "connSettings", "mode")
        mstrHost = GetSetting("Logical Office Evolution", "connSettings", "host")
        mstrOtherHost = GetSetting("Logical Office Evolution", "connSettings", "otherhost")
        mstrLicServer = GetSetting("Logical Office Evolution", "connSettings", "licserver")
        mstrLicServerOther = GetSetting("Logical Office Evolution", "connSettings", "otherhostlicserver")

        ' Host, mode and licence server are joined with no separators added, so any separators
        ' must already be inside the stored setting values.
        mlplCnnStrMain = "Data Source=" & mstrHost & mstrMode & mstrLicServer & ";"
        If mstrOtherHost <> "" Then
            mlplCnnStrOther = "Data Source=" & mstrOtherHost & mstrMode & mstrLicServerOther & ";"
        End If
        'Get all the Paths from Master on the Main and Other servers
        Dim strPathSql As String = "SELECT * FROM Companies order by fldCompanyName"
        Dim strPathCnnStr As String
        ' Starts with slots 0 and 1. The growth rule inside the read loop keeps slot 0 unused and
        ' the last slot empty.
        Dim strPaths(1) As String 'loop and redim

        Using cnnMain As SqlConnection = New SqlConnection(mlplCnnStrMain)
            cnnMain.Open()
            Using cmdMain As SqlCommand = New SqlCommand(strPathSql, cnnMain)
                Using rdrMain As SqlDataReader = cmdMain.ExecuteReader
                    Do While rdrMain.Read
                        ' The write lands on the current last slot and the array then grows by
                        ' one, so slot 0 is never used and the last slot is always empty. For
                        ' example, three companies fill slots 1 to 3 and leave UBound at 4. The
                        ' loop over the paths below relies on this.
                        strPaths(UBound(strPaths)) = "Data Source=" & mstrHost & mstrMode & rdrMain.Item("fldPath") & ";MultipleActiveResultSets=true"
                        ReDim Preserve strPaths(UBound(strPaths) + 1)
                    Loop
                End Using
            End Using
        End Using

        If mlplCnnStrOther <> "" Then
            Using cnnOther As SqlConnection = New SqlConnection(mlplCnnStrOther)
                cnnOther.Open()
                Using cmdOther As SqlCommand = New SqlCommand(strPathSql, cnnOther)
                    Using rdrOther As SqlDataReader = cmdOther.ExecuteReader
                        Do While rdrOther.Read
                            ' Other-server companies keep filling from the current empty last
                            ' slot, so they follow the main-server companies in the same array and
                            ' therefore in the grid.
                            strPaths(UBound(strPaths)) = "Data Source=" & mstrOtherHost & mstrMode & rdrOther.Item("fldPath") & ";MultipleActiveResultSets=true"
                            ReDim Preserve strPaths(UBound(strPaths) + 1)
                        Loop
                    End Using
                End Using
            End Using
        End If

        ' Only the header row is kept, so each AddItem below places strPaths(i) at grid row i,
        ' which the SetData calls rely on.
        fgControl.Rows.Count = 1
        ' With no companies on either server, UBound is 1 and the loop body never runs.
        For i = 1 To UBound(strPaths) - 1
            strPathCnnStr = strPaths(i)
            fileAllMode = False

            mstrDatabase = GetDatabaseName(strPathCnnStr)
            strEmailFilerPath = GetEmailManagerPath(strPathCnnStr)
            ' Fills column 0 with the database name, column 1 with a "(none)" user, columns 2 to 4
            ' with blanks and column 5 with the connection string.
            fgControl.AddItem(mstrDatabase & vbTab & "(none)" & vbTab & vbTab & vbTab & vbTab & strPathCnnStr)
            If GetSetting("Evolution Autofiler", "control", strPathCnnStr) <> vbNullString Then
                ' The value is split into the same fields SaveSettings joins. For example,
                ' "U1*User One*3*Team A*True" gives code U1, name User One, doc control 3, text
                ' Team A and file-all True.
                strPathArray = GetSetting("Evolution Autofiler", "control", strPathCnnStr).Split("*")
                strUserCode = strPathArray(0)
                strUserName = strPathArray(1)
                intDocControl = CInt(strPathArray(2))
                strParentEmailManagerPath = strPathArray(3)
                ' A four-part value has no fifth field, so fileAllMode stays False for that row.
                If UBound(strPathArray) = 4 Then
                    fileAllMode = CBool(strPathArray(4))
                End If
            Else 'load the control grid in a safe way ( non clobbering ) 
                strUserCode = ""
                strUserName = "(none)"
                intDocControl = 0
                strParentEmailManagerPath = "(none)"
            End If

            ' Column mapping: 1 user name, 2 user code, 3 doc-control text, 4 doc-control value, 6
            ' file-all flag, 7 email filer path.
            fgControl.SetData(i, 1, strUserName)
            fgControl.SetData(i, 2, strUserCode)
            fgControl.SetData(i, 3, strParentEmailManagerPath)
            fgControl.SetData(i, 4, intDocControl)
            fgControl.SetData(i, 6, fileAllMode)
            fgControl.SetData(i, 7, strEmailFilerPath)
        Next
    End Sub

    ''' <summary>
    ''' Returns the text between "Catalog=" and ";MultipleActiveResultSets=true". Both markers must
    ''' be present, in that order, as in the strings built by LoadControlGrid. For example,
    ''' "...Catalog=Db1;MultipleActiveResultSets=true" gives "Db1".
    ''' </summary>
    Private Function GetDatabaseName(ByVal strThisCnnstr As String) As String
        Dim intCnnStart As Integer
        Dim intCnnEnd As Integer

        intCnnStart = strThisCnnstr.IndexOf("Catalog=")
        intCnnEnd = strThisCnnstr.IndexOf(";MultipleActiveResultSets=true")
        GetDatabaseName = strThisCnnstr.Substring(intCnnStart + 8, intCnnEnd - intCnnStart - 8)
    End Function

    ''' <summary>
    ''' This reads the first company row with fldReference = 1. A null path, or no such row, becomes
    ''' an empty string, which the double-click handler treats as no path.
    ''' </summary>
    Private Function GetEmailManagerPath(ByVal strThisCnnstr As String) As String
        Dim cnn As SqlConnection
        Dim strSql As String

        cnn = New SqlConnection(strThisCnnstr)

        Try
            cnn.Open()
            strSql = "SELECT fldEmailFilerPath FROM Company WHERE fldReference = 1"
            Using cmd As SqlCommand = New SqlCommand(strSql, cnn)
                Using rdr As SqlDataReader = cmd.ExecuteReader
                    If Not rdr.Read() OrElse IsDBNull(rdr.Item(0)) Then
                        GetEmailManagerPath = ""
                    Else
                        GetEmailManagerPath = rdr.Item(0)
                    End If
                End Using
            End Using
        Finally
            ' Disposing here closes the connection whether the query succeeds or throws, and any
            ' exception still reaches the caller.
            If cnn IsNot Nothing Then
                cnn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Collects every grid row that has file-all set and a chosen user (a name other than
    ''' "(none)"), making sure each row's IN folder exists before it is added.
    ''' </summary>
    Private Function GetFileAllList() As List(Of FileAllEntry)
        Dim fileAllRow As FileAllEntry
        Dim strDatabaseName As String
        GetFileAllList = New List(Of FileAllEntry)

        For count = 1 To fgControl.Rows.Count - 1
            ' The database name is used only in the progress log line.
            strDatabaseName = GetDatabaseName(fgControl.GetData(count, 5))

            If fgControl.GetData(count, 6) = True AndAlso fgControl.GetData(count, 1) <> "(none)" Then
                If chkFull.Checked Then fgLog.AddItem("File All Mode for " & strDatabaseName)

                'Create the IN folder in case it does not exist. If it does exist, then the code does nothing.
                If Not System.IO.Directory.Exists(fgControl.GetData(count, 7) & fgControl.GetData(count, 2) & "\IN") Then
                    System.IO.Directory.CreateDirectory(fgControl.GetData(count, 7) & fgControl.GetData(count, 2) & "\IN")
                End If

                fileAllRow = New FileAllEntry With {
                    .path = fgControl.GetData(count, 7),
                    .userCode = fgControl.GetData(count, 2),
                    .cnnStr = fgControl.GetData(count, 5)
            }
                GetFileAllList.Add(fileAllRow)
            End If

        Next
    End Function
    ''' <summary>
    ''' Looks up the user's doc-control teams and default team in the given company database. A
    ''' Nothing user code is sent as an empty string.
    ''' </summary>
    Private Sub GetAutofilerControlData(ByVal fldUserCode As String, ByRef fldUserDocControlTeams() As String,
                        ByRef fldDefaultDocControl As Integer, ByVal strThisCnnstr As String)
        Dim strSql As String = "Select fldDocControlTeams, fldDefaultDocControlTeam from Users where UserCode = @UserCode"

        Using cnn As New SqlConnection(strThisCnnstr)
            cnn.Open()

            Using cmd As SqlCommand = New SqlCommand(strSql, cnn)
                cmd.Parameters.AddWithValue("@UserCode", If(fldUserCode, ""))
                Using rdr As SqlDataReader = cmd.ExecuteReader
                    ' When no user row matches, both ByRef outputs keep the values the caller
                    ' passed in. A stored teams value of "A^B" becomes the array {"A", "B"}.
                    If rdr.HasRows Then
                        rdr.Read()
                        fldUserDocControlTeams = rdr.Item("fldDocControlTeams").Split("^")
                        fldDefaultDocControl = rdr.Item("fldDefaultDocControlTeam")
                    End If
                End Using
            End Using
        End Using
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' The second button, No, is the default, and choosing No cancels the close so the form
        ' stays open.
        If MsgBox("If you close the Logical Office Evolution eMail autofiler " & vbCr _
                  & "both your Incoming and Outgoing eMails will be filed improperly or not at all." _
                  & vbCr & vbCr & "Only close this program if you have a problem with Outlook " _
                  & vbCr & "that cannot be resolved by closing and reopening Outlook" _
                  & vbCr & vbCr & "Continue to close the Autofiler ?", vbYesNo + vbQuestion + vbDefaultButton2) _
                  = vbNo Then
            e.Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Minimises only if chkMin is checked when this handler runs. It handles the same Load event
    ''' as frmMain_Load, which is what sets chkMin from settings.
    ''' </summary>
    Private Sub me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If chkMin.Checked Then Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub cmdRules_Click(sender As Object, e As EventArgs) Handles cmdRules.Click
        Dim frmRule As New frmRules
        frmRule.ShowDialog()
    End Sub

    Private Sub chkFull_CheckedChanged(sender As Object, e As EventArgs) Handles chkFull.CheckedChanged
        ' Copies the checkbox into the shared flag boolFullDetails. GetFileAllList reads chkFull
        ' directly to decide whether to write its log lines.
        boolFullDetails = chkFull.Checked
    End Sub

    Private Sub cmdSettings_Click(sender As Object, e As EventArgs) Handles cmdSettings.Click
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Stores each checkbox as its CheckState number: 0 unchecked, 1 checked, 2 indeterminate. The
    ''' form's load code treats only 1 as checked.
    ''' </summary>
    Private Sub SaveSettings()
        SaveSetting("Evolution Autofiler", "checkboxes", "chkin", CStr(chkIn.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkout", CStr(chkOut.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkmin", CStr(chkMin.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkrunonstartup", CStr(chkRunOnStartup.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkaction", CStr(chkAction.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkrefonly", CStr(chkRefOnly.CheckState))
        SaveSetting("Evolution Autofiler", "checkboxes", "chkmovefiledsent", CStr(chkMoveFiledSent.CheckState))
        SaveSetting("Evolution Autofiler", "user", "user", CStr(chkAction.CheckState))
        SaveSetting("Evolution Autofiler", "user", "doccontrol", CStr(chkAction.CheckState))

        For i = 1 To fgControl.Rows.Count - 1
            ' Writes each row under its connection string in the order
            ' code*name*docControl*text*fileAll, which matches the read order in LoadControlGrid.
            SaveSetting("Evolution Autofiler", "control", fgControl.GetData(i, 5), fgControl.GetData(i, 2) & "*" & fgControl.GetData(i, 1) & "*" & fgControl.GetData(i, 4) & "*" & fgControl.GetData(i, 3) & "*" & fgControl.GetData(i, 6))
        Next
        ' Updates the file all list since this is now the only place we save the file.
        FileAllList = GetFileAllList()
    End Sub


    Private Sub fgControl_DoubleClick(sender As Object, e As EventArgs) Handles fgControl.DoubleClick
        Dim frmAutofilerComboMain As New frmAutofilerCombo
        Dim pathExists As Boolean

        ' A blank column 7 is how an empty result from GetEmailManagerPath reaches the dialog as
        ' pathExists False.
        If fgControl.GetData(fgControl.Row, 7) <> "" Then
            pathExists = True
        Else
            pathExists = False
        End If

        frmAutofilerComboMain.CnnStr = fgControl.GetData(fgControl.Row, 5)
        frmAutofilerComboMain.pathExists = pathExists

        ' Changes reach the grid only when the dialog returns OK. SaveSettings then saves every
        ' row, not just this one, and rebuilds FileAllList.
        If frmAutofilerComboMain.ShowDialog = DialogResult.OK Then
            fgControl.SetData(fgControl.Row, 1, frmAutofilerComboMain.cboUser.Text)
            fgControl.SetData(fgControl.Row, 2, frmAutofilerComboMain.cboUser.SelectedValue)
            fgControl.SetData(fgControl.Row, 3, frmAutofilerComboMain.cboDocControl.Text)
            fgControl.SetData(fgControl.Row, 4, frmAutofilerComboMain.cboDocControl.SelectedValue)
            fgControl.SetData(fgControl.Row, 6, frmAutofilerComboMain.chkFileAll.Checked)
            SaveSettings()
        End If
    End Sub

    Private Sub cmdRefileIncoming_Click(sender As Object, e As EventArgs) Handles cmdRefileIncoming.Click
        ' Calls Refiler with justInbox set to True.
        Dim autofiler As New EvolutionAutofilerZALVAVIO
        Dim justInbox As Boolean = True
        autofiler.Refiler(justInbox)
    End Sub
End Class
