' Generates class source files from SQL Server tables, using connection strings remembered in an
' XML file in the working directory. Load fills the connection list from that file, or creates it
' with one empty row. Connecting lists the database's user tables and appends the connection
' string to the file if it is new. Selecting tables enables OK. OK then writes either one file
' chosen in a save dialog or one file per table in a chosen folder, each through
' TableToNetClass.DoWork.
Imports Soldalio.TableToDotNetClass.TableToNetClass
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Soldalio.ProductRegistration

Partial Public Class FrmMain

    ''' <summary>
    ''' Holds the trimmed connection text from the last connect attempt; doOne and doMul read
    ''' txtConnect again instead of using it.
    ''' </summary>
    Private ConString As String

    Public Sub New()
        MyBase.New()

        Dim pr As New ProductRegistration.ProductRegistration
        pr.ProductCode = "TTDNC059"
        pr.ProductName = "TableToDotNetClass"
        pr.TrailPeriod = 10
        ' The form stays disabled unless CheckRegistration returns True; this is set before
        ' InitializeComponent runs.
        Me.Enabled = pr.CheckRegistration()


        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ' Clearing the list and disabling OK stops tables from a previous connection being
        ' generated against the new string.
        ddTables.Items.Clear()
        btnOK.Enabled = False

        ConString = txtConnect.Text.Trim

        Dim i As Integer
        Dim found As Boolean = False
        Dim myconnection As SqlConnection
        Dim mycommand As SqlCommand
        Dim myDataRead As SqlDataReader
        Dim ds As DataSet
        Dim dr As DataRow

        ds = New DataSet
        ' Expects the file that Load created, with the remembered strings in column 0 of its first
        ' table.
        ds.ReadXml("conextstrinf.xml")

        myconnection = New SqlConnection
        ' The query returns the name and id of each user table; only the name column is read
        ' below.
        mycommand = New SqlCommand("select name,id from dbo.sysobjects where OBJECTPROPERTY(id, N'IsUserTable') = 1")

        Try
            myconnection = New SqlConnection(ConString)
            myconnection.Open()

            mycommand.Connection = myconnection
            mycommand.CommandType = CommandType.Text
            myDataRead = mycommand.ExecuteReader

            Do While myDataRead.Read = True
                ddTables.Items.Add(CStr(myDataRead(0)))
            Loop

            ' The comparison trims both sides, so " Server=a " and "Server=a" count as the same
            ' entry. The check runs only after the query succeeded, so a string that fails to
            ' connect is never stored.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If CType(ds.Tables(0).Rows(i)(0), String).Trim = ConString.Trim Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                dr = ds.Tables(0).NewRow
                dr(0) = ConString

                ds.Tables(0).Rows.Add(dr)
                ' Rewrites the whole file, with the new string as the last row.
                ds.WriteXml("conextstrinf.xml")
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtConnect.Focus()
        Finally
            If Not myDataRead Is Nothing Then
                myDataRead.Close()
            End If
            ' The connection is closed only if Open succeeded, but it is disposed in every case.
            If myconnection.State = ConnectionState.Open Then
                myconnection.Close()
            End If
            myconnection.Dispose()
            mycommand.Dispose()
        End Try

    End Sub

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub doOne()
        Dim g As DialogResult
        Dim iProvider As Provider
        Dim nc As TableToNetClass

        ' The save dialog proposes the selected table's name as the file name.
        sfdSave.FileName = ddTables.Text
        g = sfdSave.ShowDialog()

        Try
            If g = DialogResult.OK Then
                ' If no language option is checked, iProvider keeps the enum's default value.
                If optCS.Checked = True Then
                    iProvider = Provider.CS
                ElseIf optJS.Checked = True Then
                    iProvider = Provider.JS
                ElseIf optVB.Checked = True Then
                    iProvider = Provider.VB
                ElseIf optVJS.Checked = True Then
                    iProvider = Provider.VJS
                End If

                nc = New TableToNetClass
                nc.DoWork(iProvider, sfdSave.FileName, ddTables.Text, txtConnect.Text.Trim)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

        End Try
    End Sub

    Private Sub doMul()
        Dim g As DialogResult
        Dim iProvider As Provider
        Dim iitem As Integer
        Dim nc As TableToNetClass
        Dim ItemCollection As ListBox.SelectedIndexCollection

        sfdSave.FileName = ddTables.Text
        g = fb.ShowDialog()
        Try
            ' Any result other than Cancel, not only OK, starts generation.
            If g <> DialogResult.Cancel Then
                If optCS.Checked = True Then
                    iProvider = Provider.CS
                ElseIf optJS.Checked = True Then
                    iProvider = Provider.JS
                ElseIf optVB.Checked = True Then
                    iProvider = Provider.VB
                ElseIf optVJS.Checked = True Then
                    iProvider = Provider.VJS
                End If

                ItemCollection = ddTables.SelectedIndices
                For iitem = 0 To ItemCollection.Count - 1
                    nc = New TableToNetClass
                    ' Each file path is the folder, a backslash and the table name, with no
                    ' extension added here. An exception stops the loop, so tables after the
                    ' failing one are not written.
                    nc.DoWork(iProvider, fb.SelectedPath & "\" & ddTables.Items(ItemCollection(iitem)).ToString, ddTables.Items(ItemCollection(iitem)).ToString, txtConnect.Text.Trim)
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' A multiple selection goes to the folder dialog. A single selection goes to the save
        ' dialog.
        If ddTables.SelectedItems.Count > 1 Then
            doMul()
        Else
            doOne()
        End If

    End Sub

    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim i As Integer
        Dim ds As DataSet
        Dim dr As DataRow
        Dim dt As DataTable

        ds = New DataSet

        Try
            If File.Exists("conextstrinf.xml") Then
                ds.ReadXml("conextstrinf.xml")

                ' Each stored string, including the empty first-run row, becomes a choice in the
                ' connection box.
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    txtConnect.Items.Add(CType(ds.Tables(0).Rows(i)(0), String))
                Next
            Else
                ' On first run the file is created with one column and one empty row, so
                ' btnConnect_Click can read Tables(0).
                dt = New DataTable("conectstring")
                dt.Columns.Add("name")

                dr = dt.NewRow
                dr(0) = ""
                dt.Rows.Add(dr)
                ds.Tables.Add(dt)

                ds.WriteXml("conextstrinf.xml")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
        End Try
    End Sub

    Private Sub ddTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddTables.SelectedIndexChanged
        ' btnOK starts disabled, is disabled again on connecting and is enabled only here, while a
        ' table is selected.
        btnOK.Enabled = ddTables.SelectedItems.Count > 0
    End Sub
End Class
