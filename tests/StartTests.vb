Imports System.IO
Imports Xunit

''' <summary>Starting the library: init, DSNs, the shared connection, caller SQL, version.</summary>
Public Class StartTests
    Public Sub New()
        Library.Install()
    End Sub

    <Fact>
    Public Sub Init_WithoutDsn_CopiesModelAndRegistersAccessDsn()
        Assert.True(GGDta.Init())
        Assert.Equal("FENDEVO", GGDta.DSN)
        Assert.True(GGDta.IsConnected)
        Assert.Equal(GBasic.GDeclaration.EDBDriverType.DBFile, GGDta.BaseType)
        Assert.True(File.Exists(Path.Combine(GPath, "DB", "FENDEVO.MDB")))
        Assert.Contains("[FENDEVO]", File.ReadAllText(Path.Combine(GPath, "INI", "ODBC.ini")))
    End Sub
End Class
