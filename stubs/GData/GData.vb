' Stand-in for the outside part of GData, the maker's site and inventory data: GDGlobal/GGData, the
' site profile of the current cash desk, the cash desk inventory and the GDeclaration enums. It reads
' GPATH\INI\GData.ini:
'   [Site] Profile=<name of the current cash desk's profile; none when absent or empty>
'   [Profile <name>] <descriptor>=<server name>, <descriptor>.Enabled=1|0   (e.g. SQLSERVER_FENDEVO)
'   [CashDesk <company code>/<code>] Sale=1|0   (one section for each cash desk of the inventory)
Namespace GData
    Public Module GDeclaration
        Public Enum EDatabaseDescriptor
            SQLSERVER_FENDEVO
        End Enum

        Public Enum EListLanguage
            None = 0
            FR = 1
            DE = 2
            EN = 3
            IT = 4
        End Enum

        Public Enum EMoreInfoType
            EDate
            EDateTime
        End Enum
    End Module

    Friend Module GDataFile
        Function Section(name As String) As Dictionary(Of String, String)
            Return New GBasic.GConfig(New GBasic.GBGlobal().GB.GPath & "\INI\GData.ini").ReadSection(name)
        End Function
    End Module

    Public Class GDGlobal
        Public ReadOnly Property GD As New GGData
    End Class

    Public Class GGData
        ''' <summary>Needs GB's paths, where the data is read from.</summary>
        Public Function Init() As Boolean
            Return Not String.IsNullOrEmpty(New GBasic.GBGlobal().GB.GPath)
        End Function

        ''' <summary>Fills cashDesk from the inventory; False when the desk is not in it.</summary>
        Public Function FindCashDesk(companyCode As GBasic.GBString, code As GBasic.GBString, ByRef cashDesk As GCashDesk) As Boolean
            Dim keys = Section("CashDesk " & companyCode.Value & "/" & code.Value)
            If keys Is Nothing Then Return False
            cashDesk.CompanyCode.Value = companyCode.Value
            cashDesk.Code.Value = code.Value
            cashDesk.Sale.Value = keys.ContainsKey("Sale") AndAlso keys("Sale") = "1"
            Return True
        End Function

        ''' <summary>The language of a code such as "FR" or "fr"; None for any other text.</summary>
        Public Function GetLanguageFromString(language As String) As EListLanguage
            Dim result As EListLanguage
            If [Enum].TryParse(If(language, "").Trim(), True, result) AndAlso [Enum].IsDefined(result) Then Return result
            Return EListLanguage.None
        End Function
    End Class

    Public Class GCashDesk
        Public Property CompanyCode As New GBasic.GBString
        Public Property Code As New GBasic.GBString
        Public Property Sale As New GBasic.GBBoolean
    End Class

    Public Class GSiteProfile
        Private ReadOnly _keys As Dictionary(Of String, String)

        Private Sub New(keys As Dictionary(Of String, String))
            _keys = keys
        End Sub

        Public Shared Function FindProfileOfCurrentCashDesk() As GSiteProfile
            Dim site = Section("Site")
            Dim name As String = Nothing
            If site Is Nothing OrElse Not site.TryGetValue("Profile", name) OrElse name = "" Then Return Nothing
            Return New GSiteProfile(If(Section("Profile " & name), New Dictionary(Of String, String)))
        End Function

        ''' <summary>Nothing when the profile has no such database descriptor.</summary>
        Public Function FindItem(descriptor As EDatabaseDescriptor) As GSiteProfileItem
            Dim server As String = Nothing
            If Not _keys.TryGetValue(descriptor.ToString(), server) Then Return Nothing
            Dim enabled As String = Nothing
            _keys.TryGetValue(descriptor.ToString() & ".Enabled", enabled)
            Return New GSiteProfileItem(enabled = "1", server)
        End Function
    End Class

    Public Class GSiteProfileItem
        Public ReadOnly Property Enabled As Boolean
        Public ReadOnly Property ServerName As String

        Friend Sub New(enabled As Boolean, serverName As String)
            Me.Enabled = enabled
            Me.ServerName = serverName
        End Sub
    End Class
End Namespace
