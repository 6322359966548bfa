Imports System.IO
Imports FendeVo
Imports Microsoft.Data.Sqlite

''' <summary>
''' A caller of the library: installs it in a new folder (its database made from the shipped schema,
''' the message file), starts it, and runs its main jobs on data it makes.
''' </summary>
Module Program
    ''' <summary>
    ''' Builds a throwaway install under the temp folder, then runs the library's jobs one after
    ''' another. It returns 1 only when GGDta.Init fails, and 0 once the end is reached, since the
    ''' printed results of later steps are never checked.
    ''' </summary>
    Function Main() As Integer
        ' A new GUID in "N" form (32 hex digits, no dashes) gives each run its own folder, so
        ' earlier runs cannot interfere.
        Dim root = Path.Combine(Path.GetTempPath(), "fendevo-example-" & Guid.NewGuid().ToString("N"))
        Dim g = Path.Combine(root, "g")
        Dim g7 = Path.Combine(root, "g7")
        ' CreateDirectory also creates any missing parent folders, so these three calls build the
        ' whole tree, root included.
        Directory.CreateDirectory(Path.Combine(g, "INI"))
        Directory.CreateDirectory(Path.Combine(g, "DB"))
        Directory.CreateDirectory(Path.Combine(g7, "Message"))
        ' The current cash desk's site profile puts the database on SQL Server "LOCAL", which the
        ' stand-in keeps in GPATH\DB\LOCAL.FENDEVO.sqlite: made here from the shipped schema.
        File.WriteAllLines(Path.Combine(g, "INI", "GData.ini"), {"[Site]", "Profile=WEB", "[Profile WEB]", "SQLSERVER_FENDEVO=LOCAL", "SQLSERVER_FENDEVO.Enabled=1"})
        ' Opening a connection to a missing SQLite file creates it, and ExecuteNonQuery runs each
        ' statement of the schema script in turn. The Using blocks close the file before the
        ' library is started.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(g, "DB", "LOCAL.FENDEVO.sqlite"))
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ModelDB", "FENDEVO.sql"))
                command.ExecuteNonQuery()
            End Using
        End Using
        ' File.Copy throws if the target already exists, which the fresh folder rules out.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "Message", "GMGDTA.mdb"), Path.Combine(g7, "Message", "GMGDTA.mdb"))
        ' Both variables are set for this process only, after the files exist and before Init is
        ' called.
        Environment.SetEnvironmentVariable("GPATH", g)
        Environment.SetEnvironmentVariable("G7PATH", g7)

        If Not GGDta.Init() Then
            Console.WriteLine("Init failed")
            Return 1
        End If
        ' This one connection object is passed to every later call that takes an mdb argument.
        Dim mdb As New GBasic.GMDB
        GGDta.ConnectDB(mdb)
        Console.WriteLine("Started on DSN {0}, database {1}", GGDta.DSN, GGDta.GetVersion(mdb))

        Dim config As GConfig = Nothing
        Console.WriteLine("Company C1: default configuration {0}, read back as {1}", GGDta.GetConfig(New GBasic.GBString("C1"), config), FENDEVOPersist.Config.Retrieve("C1", mdb).GetType().Name)

        Dim partner As New GPartner With {.CompanyCode = New GBasic.GBString("C1"), .Code = New GBasic.GBString("P1"), .Label = New GBasic.GBString("Web shop")}
        Dim contract As New GContract With {.CompanyCode = New GBasic.GBString("C1"), .Code = New GBasic.GBString("K1"), .Label = New GBasic.GBString("Season pass")}
        Dim link As New GPartnerContract(partner, contract, New GBasic.GBString("client1"), New GBasic.GBString("login"), New GBasic.GBString("secret"))
        ' Arguments are evaluated left to right, so the partner and the contract are added before
        ' the partner contract that refers to them, and the count is read last.
        Console.WriteLine("Partner, contract, partner contract added: {0} {1} {2}; partner contracts of C1: {3}", partner.AddNew(True), contract.AddNew(True), link.AddNew(True), GGDta.GetPartnerContracts(New GBasic.GBString("C1")).Count)

        ' The ticket copies its partner and contract keys from the link, so it belongs to the
        ' partner contract just stored.
        Dim ticket As New GPublishedTicket With {.CompanyCode = link.Partner_CompanyCode, .Partner_CompanyCode = link.Partner_CompanyCode, .Partner_Code = link.Partner_Code, .Contract_CompanyCode = link.Contract_CompanyCode, .Contract_Code = link.Contract_Code, .ProductID = New GBasic.GBString("PR1"), .ConsumerCategoryID = New GBasic.GBString("CC1"), .PriceCategoryID = New GBasic.GBString("PC1")}
        ' The ?. operator prints an empty value instead of throwing when no published ticket
        ' matches PR1, CC1 and PC1.
        Console.WriteLine("Ticket catalogue stored: {0}, read: {1}; ticket published: {2}, read back: {3}", New GTicketCatalogue(link, "<catalogue/>").AddNew(True), FENDEVOPersist.CatalogData.Find("C1", "P1", "C1", "K1", mdb).Xml, ticket.AddNew(True), GDataProxy.GetPublishedTicket(link, "PR1", "CC1", "PC1")?.ProductID.Value)

        ' The catalog is looked up by the same three credentials given to the partner contract
        ' above.
        Dim catalog = FENDEVOPersist.CatalogDefinition.Find("client1", "login", "secret", mdb)
        Dim order As New FENDEVOPersist.Order With {.Id = "A1", .Date = Now, .ConfirmationNumber = "CN1"}
        order.OrderItems.Add(New FENDEVOPersist.OrderItem With {.Id = "A1-1", .ProductId = "CAP", .Quantity = 2, .TicketPrice = 10.5D, .CurrencyCode = "CHF"})
        Console.WriteLine("Order stored: {0}", FENDEVOPersist.Order.AddNew(partner, catalog, order, mdb, True))
        ' FullObjectTree depth is asked for because the next line reads the first order item.
        Dim back = FENDEVOPersist.Order.RetrieveFirstOrderById(catalog, "A1", FENDEVOPersist.PersistenceDepthEnum.FullObjectTree, mdb)
        Console.WriteLine("Order {0} read back: {1} x {2} at {3}", back.Id, back.OrderItems(0).Quantity, back.OrderItems(0).ProductId, back.OrderItems(0).TicketPrice)
        Dim found = FENDEVOFollowUp.GOrderFilter.GetAllOrders(New FENDEVOFollowUp.GOrderFilter With {.CompanyCode = "C1", .OrderId = "A*"}, mdb)
        ' Amounts print with two decimals, so an amount of 21 shows as 21.00.
        Console.WriteLine("Orders found for A*: {0}", String.Join(", ", found.Select(Function(v) v.Id.Value & " " & v.OrderAmount.ToString("0.00"))))

        Dim contact As New GB2CContact With {.CompanyCode = New GBasic.GBString("C1"), .ContactID = New GBasic.GBString("0100001"), .LastName = New GBasic.GBString("Muster")}
        ' Evaluated left to right, so the last contact number of desk 01 is read after the contact
        ' has been added.
        Console.WriteLine("Contact {0} added: {1}; last number of desk 01: {2}", contact.ContactID.Value, contact.AddNew(mdb, True), GGDta.GetLastContactID(contact.CompanyCode, New GBasic.GBString("01"), mdb))
        Return 0
    End Function
End Module
