' Loads a licence path with no file behind it and checks that the status is a running trial
' expiring within 33 days.
Imports Xunit
Imports System.IO
Imports cViewCLASS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicenseTests

    <Fact>
    Public Sub NoLicenceFileStartsTheTrial()
        ' A new random folder ensures license.xml is absent.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sDir)
        Dim lic As New clsLicense
        lic.LoadFile(Path.Combine(sDir, "license.xml"), "LicenseDoc")
        Assert.Equal("Trial", lic.GetStatus("cViewSERVER12", "S1;R1"))
        Assert.True(lic.Trial)
        Assert.InRange(lic.ExpiredDate, Today, Today.AddDays(33))
    End Sub

End Class
