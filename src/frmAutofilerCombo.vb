''' <summary>
''' Lets the user pick a user and one of that user's document-control teams, backed by SQL Server
''' through the CnnStr connection string, which must be set before the form loads. On load the user
''' list is filled first and its selected value drives LoadControl, which asks
''' GetAutofilerControlData for the user's team list and default team, then keeps only the flagged
''' Control rows whose reference appears in that list. Every change of user rebuilds the team list.
''' OK closes with DialogResult.OK, while Cancel just closes; pathExists decides whether chkFileAll
''' can be used.
''' </summary>
Public Class frmAutofilerCombo

    ''' <summary>
    ''' Read-only row used as the data source for both combos; Value is bound as ValueMember, Descr
    ''' as DisplayMember, and the Filter column is hidden.
    ''' </summary>
    Public Class ComboItem
        Private _Value As String
        Private _Descr As String
        Private _Filter As String
        Public Sub New(ByVal pValue As String, ByVal pDescr As String, Optional ByVal pFilter As String = "")
            _Value = pValue
            _Descr = pDescr
            _Filter = pFilter
        End Sub
        Public ReadOnly Property Value() As String
            Get
                Value = _Value
            End Get
        End Property
        Public ReadOnly Property Descr() As String
            Get
                Descr = _Descr
            End Get
        End Property
        Public ReadOnly Property Filter() As String
            Get
                Filter = _Filter
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Connection string used to open a new connection for each query.
    ''' </summary>
    Public Property CnnStr As String
    Public Property RowNumber As Integer
    Public Property pathExists As Boolean

    ''' <summary>
    ''' The user combo must be filled before LoadControl, because LoadControl reads its selected
    ''' value.
    ''' </summary>
    Private Sub frmAutofilerCombo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadUserCombo()
        LoadControl(cboUser.SelectedValue)
        If pathExists = False Then
            chkFileAll.Enabled = False
        End If

    End Sub

    Private Sub LoadUserCombo()
        Dim comboList As New List(Of ComboItem)
        ' The placeholder goes in first, so SelectedIndex 0 below selects "(none)" rather than a
        ' real user.
        comboList.Add(New ComboItem("", "(none)", ""))
        Dim sql As String = "SELECT UserCode, Username FROM Users"

        Using cnn As New SqlClient.SqlConnection(CnnStr)
            cnn.Open()
            Using cmd As New SqlClient.SqlCommand(sql, cnn)
                Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read
                        comboList.Add(New ComboItem(rdr("UserCode"), rdr("UserName"), ""))
                    End While
                End Using
            End Using
        End Using

        cboUser.DataSource = comboList
        cboUser.ValueMember = "Value"
        cboUser.DisplayMember = "Descr"
        ' Only the description column stays visible in the dropdown grid.
        cboUser.Splits(0).DisplayColumns("Value").Visible = False
        cboUser.Splits(0).DisplayColumns("Filter").Visible = False
        cboUser.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' An empty user code skips the database and leaves "(none)" as the only team; otherwise a team
    ''' is listed for each match between a flagged Control row and the user's team list.
    ''' </summary>
    Private Sub LoadControl(ByVal sUser As String)
        Dim combolist As New List(Of ComboItem)

        Dim sql As String
        Dim fldUserDocControlTeams() As String
        Dim fldDefaultDocControl As Integer
        ' The Integer 0 is converted to the String Value "0" under implicit conversion.
        combolist.Add(New ComboItem(0, "(none)"))
        If sUser <> "" Then
            GetAutofilerControlData(sUser, fldUserDocControlTeams, fldDefaultDocControl)
            Using cnn As New SqlClient.SqlConnection(CnnStr)
                cnn.Open()
                sql = "Select fldReference, fldControlTeam from Control where fldDocControl = 1"
                Using cmd As New SqlClient.SqlCommand(sql, cnn)
                    Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read
                            ' Because the loop starts at 1, index 0 is skipped as well; for
                            ' example "^A^B^" splits into {"", "A", "B", ""}, UBound is 3, and
                            ' only "A" and "B" are compared.
                            For i = 1 To UBound(fldUserDocControlTeams) - 1    ' ignore last element - always null.
                                If rdr("fldReference") = fldUserDocControlTeams(i) Then
                                    combolist.Add(New ComboItem(rdr("fldReference"), rdr("fldControlTeam")))
                                End If
                            Next i
                        End While
                    End Using
                End Using

            End Using

            cboDocControl.DataSource = combolist
            cboDocControl.ValueMember = "Value"
            cboDocControl.DisplayMember = "Descr"
            cboDocControl.Splits(0).DisplayColumns("Value").Visible = False
            cboDocControl.Splits(0).DisplayColumns("Filter").Visible = False
            ' Preselects the user's stored default team.
            cboDocControl.SelectedValue = fldDefaultDocControl

        Else
            cboDocControl.DataSource = combolist
            cboDocControl.ValueMember = "Value"
            cboDocControl.DisplayMember = "Descr"
            cboDocControl.Splits(0).DisplayColumns("Value").Visible = False
            cboDocControl.Splits(0).DisplayColumns("Filter").Visible = False
            cboDocControl.SelectedValue = 0

        End If

    End Sub


    ''' <summary>
    ''' Results are returned through the ByRef parameters, and both keep their incoming values when
    ''' the user code matches no row.
    ''' </summary>
    Private Sub GetAutofilerControlData(ByVal fldUserCode As String, ByRef fldUserDocControlTeams() As String, ByRef fldDefaultDocControl As Integer)
        Dim sSql As String

        sSql = "Select fldDocControlTeams, fldDefaultDocControlTeam from Users where UserCode = @UserCode"

        Using Ocnn As New SqlClient.SqlConnection(CnnStr)
            Ocnn.Open()
            Using ocCmd1 As New SqlClient.SqlCommand(sSql, Ocnn)
                ocCmd1.Parameters.AddWithValue("@UserCode", fldUserCode)
                Using ocReader = ocCmd1.ExecuteReader()
                    If ocReader.HasRows Then
                        ' Only the first matching row is read.
                        ocReader.Read()
                        ' The team list is stored as one caret-separated string.
                        fldUserDocControlTeams = ocReader("fldDocControlTeams").Split("^")
                        fldDefaultDocControl = ocReader("fldDefaultDocControlTeam")
                    End If
                End Using
            End Using ' command
        End Using   ' connection

    End Sub

    ''' <summary>
    ''' Rebuilds the team choices every time the selected user changes.
    ''' </summary>
    Private Sub cboUser_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboUser.SelectedValueChanged

        LoadControl(cboUser.SelectedValue)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Callers can tell a confirmed choice from Cancel, which closes without setting
        ' DialogResult.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()


    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub
End Class
