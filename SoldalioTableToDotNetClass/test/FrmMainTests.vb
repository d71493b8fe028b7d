Imports System.IO
Imports Xunit

' Drives FrmMain under Xvfb, each test in a working folder of its own.
Public Class FrmMainTests

    ''' <summary>
    ''' Each test shows a FrmMain in a fresh temporary folder made the working directory, so the
    ''' relative conextstrinf.xml that the form reads and writes starts out absent. Opened shows the
    ''' form, which raises Load and creates or reads that file. The tests then drive the buttons and
    ''' check the controls and the file.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' xUnit builds a new instance for each test, so this runs before every test.
        Environment.CurrentDirectory = folder
    End Sub

    Private Shared Function Opened() As FrmMain
        Dim form As New FrmMain
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub OpensInTheTrialAndListsTheSavedConnectionStrings()
        Dim form As FrmMain = Opened()
        Assert.True(form.Enabled)
        Assert.True(File.Exists("conextstrinf.xml"))
        form.Close()

        ' These two rows replace the file written by the first open, so the second open must list
        ' exactly them, in order.
        File.WriteAllText("conextstrinf.xml", "<NewDataSet><conectstring><name>Data Source=a</name></conectstring><conectstring><name>Data Source=b</name></conectstring></NewDataSet>")
        form = Opened()
        Assert.Equal(New Object() {"Data Source=a", "Data Source=b"}, form.txtConnect.Items.Cast(Of Object)().ToArray())
        form.Close()
    End Sub

    <Fact>
    Public Sub ConnectListsTheTablesAndSavesTheStringOnce()
        ' The SQL Server stand-in with stubs/Shop.sql on a free port.
        Dim stubs As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the output folder until a parent holds stubs/sqlserver.py.
        Do Until File.Exists(Path.Combine(stubs, "stubs/sqlserver.py"))
            stubs = Path.GetDirectoryName(stubs.TrimEnd("/"c))
        Loop
        stubs = Path.Combine(stubs, "stubs")
        Dim server As Process = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}/sqlserver.py"" --port 0 ""{0}/Shop.sql""", stubs)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Dim line As String = server.StandardOutput.ReadLine()
            Dim connection As String = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":") + 1) & ";Initial Catalog=Shop;User ID=sa;Password=any"
            Dim form As FrmMain = Opened()
            form.txtConnect.Text = connection
            form.btnConnect.PerformClick()
            ' The second click finds the string already saved, so it must not be appended again.
            form.btnConnect.PerformClick()

            Assert.Equal(New Object() {"Customer", "Product"}, form.ddTables.Items.Cast(Of Object)().ToArray())
            ' Splitting on the string gives one more piece than it has occurrences, so exactly one
            ' saved copy gives 2 - 1 = 1.
            Assert.Equal(1, File.ReadAllText("conextstrinf.xml").Split(New String() {connection}, StringSplitOptions.None).Length - 1)
            Assert.False(form.btnOK.Enabled)
            form.ddTables.SelectedIndex = 1
            Assert.True(form.btnOK.Enabled)
            form.Close()
        Finally
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Dim form As FrmMain = Opened()
        form.BtnCancel.PerformClick()
        ' Cancel both closes and disposes the form.
        Assert.True(form.IsDisposed)
    End Sub

End Class
