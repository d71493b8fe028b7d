' Stand-in for the maker's registration library (Soldalio.ProductRegistration), which can't be had
' here. It holds no registration and takes no key, so only the trial decides: it runs for
' TrailPeriod days from the product's first check on this machine.
Imports System.IO

Public Class ProductRegistration

    Public ProductCode As String
    Public ProductName As String
    Public TrailPeriod As Integer

    Public Function CheckRegistration() As Boolean
        ' The date of the first check is kept in a file named after the product code.
        Dim firstCheck As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), ProductCode)

        If Not File.Exists(firstCheck) Then
            Directory.CreateDirectory(Path.GetDirectoryName(firstCheck))
            File.WriteAllText(firstCheck, DateTime.UtcNow.Ticks.ToString())
        End If

        Return (DateTime.UtcNow - New DateTime(CLng(File.ReadAllText(firstCheck)), DateTimeKind.Utc)).TotalDays < TrailPeriod
    End Function

End Class
