Imports System.IO
Imports Xunit

' Drives FrmMain under Xvfb, each test in a working folder of its own.
Public Class FrmMainTests

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(folder)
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

        File.WriteAllText("conextstrinf.xml", "<NewDataSet><conectstring><name>Data Source=a</name></conectstring><conectstring><name>Data Source=b</name></conectstring></NewDataSet>")
        form = Opened()
        Assert.Equal(New Object() {"Data Source=a", "Data Source=b"}, form.txtConnect.Items.Cast(Of Object)().ToArray())
        form.Close()
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Dim form As FrmMain = Opened()
        form.BtnCancel.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

End Class
