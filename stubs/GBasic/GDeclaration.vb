' Stand-in for the enums of GBasic.GDeclaration, and for GBasic's IDatabaseConfigurator interface
' (implemented by the library for the maker's database tooling).
Namespace GBasic
    Public Module GDeclaration
        ''' <summary>ESQLServer for an SQL Server DSN, DBFile for an Access (file) DSN.</summary>
        Public Enum EDBDriverType
            ESQLServer = 0
            DBFile = 1
        End Enum

        Public Enum EErrorLevel
            ErrInformation = 0
            FATAL = 1
        End Enum

        Public Enum EDBJob
            None = 0
        End Enum
    End Module

    Public Interface IDatabaseConfigurator
        Function GetDSN(CompanyCode As String) As GDsn
        ReadOnly Property DataTransfertScriptName As String
        ReadOnly Property JobType As GDeclaration.EDBJob
        ReadOnly Property ScriptName As String
        ReadOnly Property SQLServerDBName(CompanyCode As String) As String
        ReadOnly Property SQLServerFileName(CompanyCode As String, SeasonCode As String) As String
        ReadOnly Property HasPhotoPath As Boolean
        Property PhotoPath As String
    End Interface
End Namespace
