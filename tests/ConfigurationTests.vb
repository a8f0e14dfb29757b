Imports ArcMapClassElriMex
Imports ArcMapClassElriMex.ElriMex

''' <summary>Licence texts, elrimex.ini parsing and query extents: the rules the start and the ElriMex link rest on.</summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' The lines come in the order the parser expects: build, then dongle, then one "- " line per
    ''' module. The modules come back without the "- " prefix.
    ''' </summary>
    Private Const LicenceText As String = "Build: A1230524" & vbCrLf & "Dongle: D4711" & vbCrLf & "- Base Module" & vbCrLf & "- ArcGIS Extension"

    <Fact>
    Public Sub Licence_TextGivesBuildDongleAndModules()
        Assert.Equal("A1230524", ocLicence.extractBuild(LicenceText))
        Assert.Equal("D4711", ocLicence.extractDongle(LicenceText))
        Assert.Equal(New List(Of String) From {"Base Module", "ArcGIS Extension"}, ocLicence.extractModules(LicenceText))
        ' The Modules property joins the module names in text order, with a comma and a space
        ' between them.
        Assert.Equal("Base Module, ArcGIS Extension", New ocLicence(LicenceText).Modules)
        ' A text without a Dongle line gives an empty string rather than an exception.
        Assert.Equal("", ocLicence.extractDongle("Build: A1230524"))
        ' A "- " line that is the text's first line is not read as a module.
        Assert.Empty(ocLicence.extractModules("- not a module on the first line"))
    End Sub

    <Fact>
    Public Sub Licence_BuildsCompareByYearMonthNumber()
        ' Compared digit by digit, 999 beats 001, yet this build sorts first. So the last four
        ' digits (0524 against 0625) count before the three-digit number.
        Assert.True(ocLicence.BuildComp("A9990524", "A0010625") < 0)
        ' The last four digits are the same, so the number decides: 002 beats 001.
        Assert.True(ocLicence.BuildComp("B0020625", "A0010625") > 0)
        ' Builds that differ only in the leading letter compare equal, so the letter is ignored.
        Assert.Equal(0, ocLicence.BuildComp("A0010625", "Z0010625"))
        Assert.Throws(Of ArgumentException)(Function() ocLicence.BuildComp("1.2", "A0010625"))
    End Sub

    <Fact>
    Public Sub Config_SectionsAndParameters()
        Dim aText As String = "[System]" & vbCrLf & "ProgramData = C:\PD" & vbCrLf & "[Database]" & vbCrLf & "X=1" & vbCrLf & "UserADODataBases=false"
        Dim aErr As Integer = -1
        Dim aConf As New ElriMexConfiguration("")
        ' Section names match regardless of case, so "database" finds [Database]. aErr starts at
        ' -1, so the 0 below shows the call set it.
        Dim aSec As String = aConf.GetConfigSection(aText, "database", aErr)
        Assert.Equal(0, aErr)
        Assert.Equal("false", ElriMexConfiguration.GetConfigParameter(aSec, "UserADODataBases"))
        ' Spaces around "=" are trimmed, so "ProgramData = C:\PD" yields "C:\PD".
        Assert.Equal("C:\PD", ElriMexConfiguration.GetConfigParameter(aConf.GetConfigSection(aText, "System", aErr), "ProgramData"))
        Assert.Equal("dflt", ElriMexConfiguration.GetConfigParameter(aSec, "Missing", "dflt"))
        ' An absent section gives an empty string and sets aErr to 1, while an empty section name
        ' throws instead.
        Assert.Equal("", aConf.GetConfigSection(aText, "Nowhere", aErr))
        Assert.Equal(1, aErr)
        Assert.Throws(Of ApplicationException)(Function() aConf.GetConfigSection(aText, "", aErr))
    End Sub

    <Fact>
    Public Sub Config_SystemDatabasesComeFromElriMexIni()
        ' A fresh folder under the temp path for each run keeps this test's elrimex.ini apart from
        ' any other.
        Dim aDir As String = Path.Combine(Path.GetTempPath(), "emx_conf_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(aDir)
        ' Broken points at a section that this elrimex.ini lacks, so only Demo may come back from
        ' Databases below.
        File.WriteAllText(Path.Combine(aDir, "elrimex.ini"), String.Join(vbCrLf, {
            "[System]", "ProgramData=" & aDir, "[Database]", "UserADODataBases=false",
            "[Systemdatabases]", "Demo=DemoDB", "Broken=NoSection",
            "[DemoDB]", "ADOConnection=Provider=MSDASQL;Data Source=emx_demo"}))
        File.WriteAllText(Path.Combine(aDir, "DemoDB.ini"), "[Database]" & vbCrLf & "Owner=geo")

        Dim aConf As New ElriMexConfiguration(aDir)
        Assert.False(aConf.UserDataBasesEnabled)
        ' The same folder again with the same elrimex.ini is no change; a changed elrimex.ini is one.
        aConf.ElriMexAFolder = aDir
        Assert.False(aConf.ElriMexIniAltered)
        File.AppendAllText(Path.Combine(aDir, "elrimex.ini"), vbCrLf & "[Other]")
        aConf.ElriMexAFolder = aDir
        Assert.True(aConf.ElriMexIniAltered)
        ' ProgramData comes back as the folder named in the ini, with a trailing directory
        ' separator added.
        Assert.Equal(aDir & Path.DirectorySeparatorChar, aConf.ProgramData)
        Dim aDbs As List(Of elrimexDBShortDef) = aConf.Databases()
        Assert.Equal(1, aDbs.Count)
        Assert.Equal("DemoDB", aDbs(0).Name)
        ' Name is the section that the [Systemdatabases] entry points to, and Parameter is the
        ' entry's key.
        Assert.Equal("Demo", aDbs(0).Parameter)
        Assert.Equal(elrimexDBSource.SYS, aDbs(0).Source)
        Assert.Equal("Provider=MSDASQL;Data Source=emx_demo", aDbs(0).ADOConnection)
        ' The database's own ini file comes first, so its [Database] values are found too.
        Assert.Equal("geo", ElriMexConfiguration.GetConfigParameter(aConf.GetDbConfig("DemoDB"), "Owner"))
        ' A random name makes sure the database is unknown, which gives elrimexDBSource.None.
        Assert.Equal(elrimexDBSource.None, aConf.GetDbSource("Unknown_" & Guid.NewGuid.ToString("N")))
        Assert.True(ElriMexConfiguration.IsElriMexRoot(Path.Combine(aDir, "elrimex.ini")))
    End Sub

    <Fact>
    Public Sub QueryExtent_ParsesAndPrintsItsText()
        Dim aExt As New ocQueryExtent("(1.5, 2),(3, 4)")
        Assert.Equal(1.5, aExt.Xmin)
        Assert.Equal(4.0, aExt.Ymax)
        ' ToString writes three decimals per coordinate, with a comma and a space between the
        ' points, whatever spacing the input had.
        Assert.Equal("(1.500, 2.000), (3.000, 4.000)", aExt.ToString())
        ' The text is read back alike where the culture writes a decimal comma.
        Dim aCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(1.5, New ocQueryExtent(aExt.ToString()).Xmin)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = aCulture
        End Try
        ' A text with one point, or with a coordinate that is not a number, is rejected with
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New ocQueryExtent("(1, 2)"))
        Assert.Throws(Of ArgumentException)(Function() New ocQueryExtent("(a, 2),(3, 4)"))
    End Sub

End Class
