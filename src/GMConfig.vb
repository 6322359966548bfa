' Reads and writes each company's configuration: the common row in Config, the extra row in
' [370Config] or HS2Config that matches the company's ACType, and partner entries in ConfigOCC.
' GetAllConfigs reads every company code and calls GetConfig for each one. GetConfig reads the
' Config row, swaps the caller's object for the subtype that ACType selects, fills the subtype's
' own fields, then the common fields, then the supported languages and manufacturers. The write
' methods take a GCommit flag: when it is True they open and close their own transaction on
' GGlobal.MDB; when it is False they run inside the caller's. Failed lookups write the class,
' method and key into GGlobal.Error.
Imports GBasic
Imports GData

Friend Class GMConfig
    ''' <summary>
    ''' Returns the list even when the first query fails; it is then empty and GGlobal.Error names
    ''' this method. A company whose GetConfig fails is left out of the list, but the loop carries
    ''' on with the next company.
    ''' </summary>
    Public Function GetAllConfigs(ByVal mdb As GMDB) As Generic.List(Of GConfig)
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing
        Dim Config As GConfig = Nothing
        Dim cc As New GBString
        Dim arr As New Generic.List(Of GConfig)

        sSQL = "SELECT CompanyCode FROM Config"
        ' Unlike the other lookups, this query reads no row count, so an empty Config table simply
        ' skips the loop and gives an empty list rather than an error.
        If mdb.ExecuteQueryWithResultNoNbr(sSQL, result) Then
            Do While Not result.EOF
                ' cc is one object refilled on every pass. Each company gets a new Config, which
                ' GetConfig replaces for each company type it recognises.
                cc.SQLToVB(result.rdoColumns("CompanyCode").Value)
                ' Starts as a plain GConfig. If ACType matches none of GetConfig's cases,
                ' GetConfig keeps this object and fills only the common fields on it.
                Config = New GConfig(cc.Value)
                If GetConfig(cc, mdb, Config) Then
                    arr.Add(Config)
                End If
                result.MoveNext()
            Loop
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            GGlobal.Error.Info = ""
        End If
        ' The result set is closed on both paths, because the loop can run to the end of it or the
        ' query can fail partway.
        If Not result Is Nothing Then result.Close()
        Return arr
    End Function
    ''' <summary>
    ''' Config is ByRef because the Select Case below may replace the caller's object with a
    ''' G370Config or GHS2Config. For any other ACType value, the object the caller passed in is
    ''' kept and filled in place.
    ''' </summary>
    Public Function GetConfig(ByVal CompanyCode As GBString, ByVal mdb As GMDB, ByRef Config As GConfig) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim AC As GDeclaration.EControlType
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldList()
        sSQL &= " FROM Config"
        sSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        Dim nbr As Integer
        bResult = mdb.ExecuteQueryWithResult(sSQL, result, nbr)
        ' Exactly one row must match. No row and duplicate rows both give False.
        bResult = bResult And nbr = 1
        If bResult Then
            AC = result.rdoColumns("ACType").Value
            Select Case AC
                Case GDeclaration.EControlType.EDTACT370
                    Config = New G370Config(CompanyCode.Value)
                    ' The Boolean from GetFields370 is not folded into bResult. If there is no
                    ' [370Config] row, Url keeps its value from the constructor and GGlobal.Error
                    ' still names GetFields370, yet GetConfig can return True.
                    GetFields370(mdb, CompanyCode, Config)
                    ' The cast is needed because Config is declared as GConfig. Web cash desks are
                    ' loaded through the shared M370WebCashDesk manager with the same mdb.
                    CType(Config, G370Config).WebCashDesks = GGlobal.M370WebCashDesk.GetWebCashDesks(mdb, CompanyCode)
                Case GDeclaration.EControlType.EDTCTHSH2
                    Config = New GHS2Config(CompanyCode.Value)
                    GetFieldsHS2(mdb, CompanyCode, Config)
                Case GDeclaration.EControlType.EDTACTNone
                    Config = New GConfig(CompanyCode.Value)
            End Select
            ' This must run after the Select Case, because each New there replaces the object.
            ' Common fields filled any earlier would be lost on the discarded instance.
            InitWithResult(result, Config)
            With Config
                ' Languages and manufacturers come from other managers and are keyed by the same
                ' company code, so the subtype chosen above does not affect them.
                .SupportedLanguages = GGlobal.MSupportedLanguage.GetLanguages(mdb, CompanyCode)
                .SupportedManufacturers = GGlobal.MSupportedManufacturer.GetManufacturers(mdb, CompanyCode)
            End With
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    Public Function Update(ByVal Config As GConfig, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        ' With GCommit False, bResult stays True and the statements join whatever transaction the
        ' caller has opened on GGlobal.MDB.
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "UPDATE Config SET B2CPaymentTypeCode=" & Config.B2CPaymentTypeCode.VBtoSQL
            sSQL &= ",B2CPaymentTypeCompanyCode=" & Config.B2CPaymentTypeCompanyCode.VBtoSQL
            sSQL &= ",B2CPaymentMICompanyCode=" & Config.B2CPaymentMoreInfoCompanyCode.VBtoSQL
            sSQL &= ",B2CPaymentMICode=" & Config.B2CPaymentMoreInfoCode.VBtoSQL
            sSQL &= ",SaleTimeLimit=" & Config.SaleTimeLimit.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
            ' ACType and PublishWarning are joined in as raw numbers, not through VBtoSQL, so they
            ' land in the SQL unquoted.
            sSQL &= ",ACType=" & Config.ACType
            sSQL &= ",PublishWarning=" & Config.PublishWarning
            sSQL &= ",OrderPaymentTypeCompanyCode=" & Config.OrderPaymentTypeCompanyCode.VBtoSQL
            sSQL &= ",OrderPaymentTypeCode=" & Config.OrderPaymentTypeCode.VBtoSQL
            sSQL &= ",PITCash=" & Config.PITCash.VBtoSQL
            sSQL &= ",PITCreditCard=" & Config.PITCreditCard.VBtoSQL
            sSQL &= ",AddPayment1=" & Config.AddPayment1.VBtoSQL
            sSQL &= ",AddPayment2=" & Config.AddPayment2.VBtoSQL
            sSQL &= ",AddPay1Attribute=" & Config.AddPay1Attribute.VBtoSQL
            sSQL &= ",AddPay2Attribute=" & Config.AddPay2Attribute.VBtoSQL
            ' VBtoSQLEgal is appended straight after the column name, so it must supply both the
            ' comparison and the literal.
            sSQL &= " WHERE CompanyCode" & Config.CompanyCode.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        ' After the Config row is saved, the company's [370Config] row (with its web cash desks)
        ' and its HS2Config row are both deleted in the same transaction. The caller must then add
        ' the row for the current type with AddNew370 or AddNewHS2. Each step runs only if every
        ' earlier one succeeded.
        If bResult Then bResult = Delete370(Config.CompanyCode, False)
        If bResult Then bResult = DeleteHS2(Config.CompanyCode, False)
        ' EndTransaction gets the combined outcome of the update and both deletes, so a failed
        ' delete decides the whole transaction's result too.
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    Public Function AddNew(ByVal Config As GConfig, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "INSERT INTO Config(CompanyCode,B2CPaymentTypeCompanyCode,B2CPaymentTypeCode,B2CPaymentMICompanyCode,"
            sSQL &= "B2CPaymentMICode,SaleTimeLimit,ACType,OrderPaymentTypeCompanyCode,OrderPaymentTypeCode,PublishWarning,"
            sSQL &= "PITCash,PITCreditCard,AddPayment1,AddPayment2,AddPay1Attribute,AddPay2Attribute) VALUES ("
            ' The values must follow the column list above, which is ordered differently from the
            ' UPDATE. For example, ACType is the seventh value and PublishWarning the tenth, after
            ' the two OrderPaymentType codes.
            sSQL &= Config.CompanyCode.VBtoSQL
            sSQL &= "," & Config.B2CPaymentTypeCompanyCode.VBtoSQL
            sSQL &= "," & Config.B2CPaymentTypeCode.VBtoSQL
            sSQL &= "," & Config.B2CPaymentMoreInfoCompanyCode.VBtoSQL
            sSQL &= "," & Config.B2CPaymentMoreInfoCode.VBtoSQL
            sSQL &= "," & Config.SaleTimeLimit.DateTimeVBtoSQL(GGlobal.MDB.BaseType)
            sSQL &= "," & Config.ACType
            sSQL &= "," & Config.OrderPaymentTypeCompanyCode.VBtoSQL
            sSQL &= "," & Config.OrderPaymentTypeCode.VBtoSQL
            sSQL &= "," & Config.PublishWarning
            sSQL &= "," & Config.PITCash.VBtoSQL
            sSQL &= "," & Config.PITCreditCard.VBtoSQL
            sSQL &= "," & Config.AddPayment1.VBtoSQL
            sSQL &= "," & Config.AddPayment2.VBtoSQL
            sSQL &= "," & Config.AddPay1Attribute.VBtoSQL
            sSQL &= "," & Config.AddPay2Attribute.VBtoSQL
            sSQL &= ")"
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        ' Deletes run after the insert as well, which clears any leftover type rows stored under
        ' this company code before the caller adds the row for the new type.
        If bResult Then bResult = Delete370(Config.CompanyCode, False)
        If bResult Then bResult = DeleteHS2(Config.CompanyCode, False)
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    ''' <summary>
    ''' Inserts only. Nothing here removes an existing HS2Config row first; AddNew and Update clear
    ''' it beforehand.
    ''' </summary>
    Public Function AddNewHS2(ByVal Config As GHS2Config, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "INSERT INTO HS2Config (CompanyCode, HostName"
            sSQL &= ", PortNumber, IssuerId, ReceiverId,DayChange) VALUES ("
            sSQL &= Config.CompanyCode.VBtoSQL()
            sSQL &= "," & Config.HostName.VBtoSQL()
            ' PortNumber, IssuerId and ReceiverId go in as raw numbers. DayChange is formatted as
            ' a time for the database kind given by BaseType.
            sSQL &= "," & Config.PortNumber
            sSQL &= "," & Config.IssuerId
            sSQL &= "," & Config.ReceiverId
            sSQL &= "," & Config.DayChange.TimeVBtoSQL(GGlobal.MDB.BaseType)
            sSQL &= ")"
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    Public Function AddNew370(ByVal Config As G370Config, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            ' The table name is bracketed because it begins with a digit.
            sSQL = "INSERT INTO [370Config] (CompanyCode,Url) VALUES ("
            sSQL &= Config.CompanyCode.VBtoSQL()
            sSQL &= "," & Config.Url.VBtoSQL()
            sSQL &= ")"
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    ''' <summary>
    ''' Reads only Url, because the constructor in GetConfig has already set the company code. Like
    ''' GetConfig, it needs exactly one matching row.
    ''' </summary>
    Private Function GetFields370(ByVal mdb As GMDB, ByVal CompanyCode As GBString, ByRef Config As G370Config) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldList370()
        sSQL &= " FROM [370Config]"
        sSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        Dim nbr As Integer
        bResult = mdb.ExecuteQueryWithResult(sSQL, result, nbr)
        bResult = bResult And nbr = 1
        If bResult Then
            InitWithResult370(result, Config)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    ''' <summary>
    ''' Same one-row rule as GetFields370. The HS2 fields are copied from the single row by
    ''' InitWithResultHS2.
    ''' </summary>
    Private Function GetFieldsHS2(ByVal mdb As GMDB, ByVal CompanyCode As GBString, ByRef Config As GHS2Config) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldListHS2()
        sSQL &= " FROM HS2Config"
        sSQL &= " WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
        Dim nbr As Integer
        bResult = mdb.ExecuteQueryWithResult(sSQL, result, nbr)
        bResult = bResult And nbr = 1
        If bResult Then
            InitWithResultHS2(result, Config)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            GGlobal.Error.Info = CompanyCode.Value
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function
    Private Function DeleteHS2(ByVal CompanyCode As GBString, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "DELETE FROM HS2Config WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    ''' <summary>
    ''' Always called with GCommit False from Update and AddNew, so it joins their transaction.
    ''' </summary>
    Private Function Delete370(ByVal CompanyCode As GBString, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            ' The company's web cash desks are deleted before the [370Config] row, and that row is
            ' deleted only if this step succeeded.
            bResult = GGlobal.M370WebCashDesk.DeleteAllFromCompany(CompanyCode, False)
        End If
        If bResult Then
            sSQL = "DELETE FROM [370Config] WHERE CompanyCode" & CompanyCode.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function
    ''' <summary>
    ''' The names here must match the column names InitWithResult reads. The MI columns map to the
    ''' MoreInfo properties.
    ''' </summary>
    Private Function GetFieldList() As String
        Return "CompanyCode,B2CPaymentTypeCompanyCode,B2CPaymentTypeCode,B2CPaymentMICompanyCode,B2CPaymentMICode,SaleTimeLimit,ACType,OrderPaymentTypeCompanyCode,OrderPaymentTypeCode,PublishWarning,PITCash,PITCreditCard,AddPayment1,AddPayment2,AddPay1Attribute,AddPay2Attribute"
    End Function
    Private Function GetFieldList370() As String
        Return "CompanyCode,Url"
    End Function
    Private Function GetFieldListHS2() As String
        Return "CompanyCode,HostName,PortNumber,IssuerId,ReceiverId,DayChange"
    End Function
    Private Sub InitWithResult(ByVal result As GMDBResultSet, ByRef Config As GConfig)
        With Config
            ' SQLToVB fills objects that already exist in place, so the GBString-like properties
            ' must have been created by the GConfig constructor. Only ACType and PublishWarning
            ' are assigned new values, via CInt.
            .CompanyCode.SQLToVB(result.rdoColumns("CompanyCode").Value)
            .B2CPaymentTypeCompanyCode.SQLToVB(result.rdoColumns("B2CPaymentTypeCompanyCode").Value)
            .B2CPaymentTypeCode.SQLToVB(result.rdoColumns("B2CPaymentTypeCode").Value)
            .B2CPaymentMoreInfoCompanyCode.SQLToVB(result.rdoColumns("B2CPaymentMICompanyCode").Value)
            .B2CPaymentMoreInfoCode.SQLToVB(result.rdoColumns("B2CPaymentMICode").Value)
            .ACType = CInt(result.rdoColumns("ACType").Value)
            .PublishWarning = CInt(result.rdoColumns("PublishWarning").Value)
            .OrderPaymentTypeCompanyCode.SQLToVB(result.rdoColumns("OrderPaymentTypeCompanyCode").Value)
            .OrderPaymentTypeCode.SQLToVB(result.rdoColumns("OrderPaymentTypeCode").Value)
            .SaleTimeLimit.SQLToVB(result.rdoColumns("SaleTimeLimit").Value)
            .PITCash.SQLToVB(result.rdoColumns("PITCash").Value)
            .PITCreditCard.SQLToVB(result.rdoColumns("PITCreditCard").Value)
            .AddPayment1.SQLToVB(result.rdoColumns("AddPayment1").Value)
            .AddPayment2.SQLToVB(result.rdoColumns("AddPayment2").Value)
            .AddPay1Attribute.SQLToVB(result.rdoColumns("AddPay1Attribute").Value)
            .AddPay2Attribute.SQLToVB(result.rdoColumns("AddPay2Attribute").Value)
        End With
    End Sub
    Private Sub InitWithResult370(ByVal result As GMDBResultSet, ByRef Config As G370Config)
        With Config
            .Url.SQLToVB(result.rdoColumns("Url").Value)
        End With
    End Sub
    Private Sub InitWithResultHS2(ByVal result As GMDBResultSet, ByRef Config As GHS2Config)
        With Config
            .HostName.SQLToVB(result.rdoColumns("HostName").Value)
            ' These three are assigned straight from the column value with no explicit conversion,
            ' unlike HostName and DayChange, which go through SQLToVB.
            .PortNumber = result.rdoColumns("PortNumber").Value
            .IssuerId = result.rdoColumns("IssuerId").Value
            .ReceiverId = result.rdoColumns("ReceiverId").Value
            .DayChange.SQLToVB(result.rdoColumns("DayChange").Value)
        End With
    End Sub

    ''' <summary>
    ''' The partner row is keyed by Partner_CompanyCode and Partner_Code, and the other four columns
    ''' are stored exactly as VBtoSQL renders them.
    ''' </summary>
    Public Function AddNewConfigOCC(ByVal ConfOCC As GConfigOCC, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "INSERT INTO	ConfigOCC (Partner_CompanyCode, Partner_Code, Url, ClientName, UserName, Password) VALUES ("
            sSQL &= ConfOCC.Partner_CompanyCode.VBtoSQL()
            sSQL &= "," & ConfOCC.Partner_Code.VBtoSQL()
            sSQL &= "," & ConfOCC.URL.VBtoSQL()
            sSQL &= "," & ConfOCC.ClientName.VBtoSQL()
            sSQL &= "," & ConfOCC.UserName.VBtoSQL()
            sSQL &= "," & ConfOCC.Password.VBtoSQL()
            sSQL &= ")"
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function

    ''' <summary>
    ''' Deletes the row that matches the two partner keys held in the ConfOCC entry itself.
    ''' </summary>
    Public Function DeleteConfigOCC(ByVal ConfOCC As GConfigOCC, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "DELETE FROM ConfigOCC WHERE Partner_CompanyCode" & ConfOCC.Partner_CompanyCode.VBtoSQLEgal
            sSQL &= " AND Partner_Code" & ConfOCC.Partner_Code.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function

    ''' <summary>
    ''' Runs the same delete as the overload above, but takes the keys from a GPartner's CompanyCode
    ''' and Code.
    ''' </summary>
    Public Function DeleteConfigOCC(ByVal Partner As GPartner, ByVal GCommit As Boolean) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String

        bResult = True
        If GCommit Then bResult = GGlobal.MDB.BeginTransaction
        If bResult Then
            sSQL = "DELETE FROM ConfigOCC WHERE Partner_CompanyCode" & Partner.CompanyCode.VBtoSQLEgal
            sSQL &= " AND Partner_Code" & Partner.Code.VBtoSQLEgal
            bResult = GGlobal.MDB.ExecuteQuery(sSQL)
        End If
        If GCommit Then GGlobal.MDB.EndTransaction(bResult)
        Return bResult
    End Function

    ''' <summary>
    ''' Uses GGlobal.MDB rather than a passed connection. ConfOCC must already exist, because it is
    ''' filled in place and never replaced. If the row count is anything but one, the method returns
    ''' False and ConfOCC is left untouched.
    ''' </summary>
    Public Function FindConfigOCC(ByVal PartnerCompanyCode As GBString, ByVal PartnerCode As GBString, ByRef ConfOCC As GConfigOCC) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim result As GMDBResultSet = Nothing

        sSQL = "SELECT " & GetFieldListConfigOCC()
        sSQL &= " FROM ConfigOCC"
        sSQL &= " WHERE Partner_CompanyCode" & PartnerCompanyCode.VBtoSQLEgal
        sSQL &= " AND Partner_Code" & PartnerCode.VBtoSQLEgal
        Dim nbr As Integer
        bResult = GGlobal.MDB.ExecuteQueryWithResult(sSQL, result, nbr)
        bResult = bResult And nbr = 1
        If bResult Then
            InitConfigOCCWithResult(result, ConfOCC)
        Else
            GGlobal.Error.Class = Me.GetType.Name
            GGlobal.Error.Method = Reflection.MethodInfo.GetCurrentMethod().Name
            ' The partner code is recorded in its SQL literal form, while the company code is
            ' recorded as its plain Value.
            GGlobal.Error.Info = PartnerCompanyCode.Value & " " & PartnerCode.VBtoSQL
        End If
        If Not result Is Nothing Then result.Close()
        Return bResult
    End Function

    Private Function GetFieldListConfigOCC() As String
        Return "Partner_CompanyCode, Partner_Code, Url, ClientName, UserName, Password"
    End Function

    Private Sub InitConfigOCCWithResult(ByVal res As GMDBResultSet, ByRef ConfOCC As GConfigOCC)
        With ConfOCC
            ' The order of assignment does not matter, since every column is read by name. Note
            ' that the Url column feeds the URL property.
            .ClientName.SQLToVB(res.rdoColumns("ClientName").Value)
            .Partner_Code.SQLToVB(res.rdoColumns("Partner_Code").Value)
            .Partner_CompanyCode.SQLToVB(res.rdoColumns("Partner_CompanyCode").Value)
            .Password.SQLToVB(res.rdoColumns("Password").Value)
            .URL.SQLToVB(res.rdoColumns("Url").Value)
            .UserName.SQLToVB(res.rdoColumns("UserName").Value)
        End With
    End Sub

End Class
