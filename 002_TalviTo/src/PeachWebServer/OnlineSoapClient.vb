' Wraps the remote OnlineSoap web service contract in a WCF client, so callers can invoke each
' operation as an ordinary synchronous method. The constructors only decide how the endpoint is
' found: from configuration by name, with an address override, or from an explicit binding. They
' pass that choice to ClientBase. Every operation then forwards its arguments unchanged and in
' declared order to the channel ClientBase exposes, and returns the service's reply as given. No
' argument is checked or transformed here, so Nothing, empty strings and SQL text reach the
' service exactly as passed, and service faults or transport errors surface to the caller as
' exceptions.
Namespace PeachWebServer
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members rather than into them, so a
    ''' breakpoint for tracing a call belongs in the caller.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class OnlineSoapClient
        Inherits System.ServiceModel.ClientBase(Of TalviTo.PeachWebServer.OnlineSoap)
        Implements TalviTo.PeachWebServer.OnlineSoap
        
        ''' <summary>
        ''' Uses the endpoint configured for the OnlineSoap contract in the application
        ''' configuration; WCF throws at construction if no such endpoint exists or if several exist
        ''' and none is chosen by name.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the configured endpoint whose name matches endpointConfigurationName exactly; an
        ''' unknown name makes construction fail rather than falling back to another endpoint.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviours from the named configuration entry but replaces its address
        ''' with remoteAddress, which must form a valid URI, so one configuration entry can target
        ''' several servers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the previous overload, but the address is an EndpointAddress the caller has
        ''' already built, so anything set on that object is used as given.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Bypasses configuration entirely: binding and address both come from the caller, so
        ''' settings such as message size limits, which matter for the DataSet replies below, must
        ''' be set on the binding object passed here.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The SQL text and database name are forwarded verbatim and the reply arrives as a
        ''' DataSet; any quoting of values inside SQL must already be done by the caller.
        ''' </summary>
        Public Function GetPBSSQL(ByVal SQL As String, ByVal db As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetPBSSQL
            ' ClientBase opens the channel on first access and later calls on this instance reuse
            ' it; once that channel faults, every further call on this client fails and a new
            ' client must be created.
            Return MyBase.Channel.GetPBSSQL(SQL, db)
        End Function
        
        ''' <summary>
        ''' Returns the service's String reply; xmlp and tbl are passed as text, and their format is
        ''' defined by the service, not checked here.
        ''' </summary>
        Public Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateLocationStocktake
            Return MyBase.Channel.UpdateLocationStocktake(xmlp, tbl, DBLocation, Location)
        End Function
        
        ''' <summary>
        ''' SearchRecords is forwarded unchanged, so what zero or a negative count means is decided
        ''' by the service.
        ''' </summary>
        Public Function GetLocationStocktake(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetLocationStocktake
            Return MyBase.Channel.GetLocationStocktake(SrchSQL, SrchTbl, DBLocation, Location, SearchRecords)
        End Function
        
        ''' <summary>
        ''' AddCount is sent as a plain Boolean; the choice between adding to and replacing counts,
        ''' if any, is made by the service.
        ''' </summary>
        Public Function UpdatePDAStocktake(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdatePDAStocktake
            Return MyBase.Channel.UpdatePDAStocktake(xmlp, DBLocation, WHArea, AddCount)
        End Function
        
        Public Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetLDX
            Return MyBase.Channel.GetLDX(SrchSQL, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' Returns Object, so the caller must test the runtime type of the reply; the signature is
        ''' identical to ImportProducts below, so calling the wrong one of the two still compiles.
        ''' </summary>
        Public Function ImportDTSProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object Implements TalviTo.PeachWebServer.OnlineSoap.ImportDTSProducts
            Return MyBase.Channel.ImportDTSProducts(db, fle, CreateNew)
        End Function
        
        Public Function ImportProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object Implements TalviTo.PeachWebServer.OnlineSoap.ImportProducts
            Return MyBase.Channel.ImportProducts(db, fle, CreateNew)
        End Function
        
        ''' <summary>
        ''' Both TaskID and CancelTask are interpreted only by the service; this method forwards
        ''' them and returns an Object the caller must type-check before use.
        ''' </summary>
        Public Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean) As Object Implements TalviTo.PeachWebServer.OnlineSoap.DisplayProgress
            Return MyBase.Channel.DisplayProgress(TaskID, CancelTask)
        End Function
        
        ''' <summary>
        ''' Seven String parameters in a row: a swapped argument, for example lcn passed where area
        ''' belongs, still compiles and is sent, so callers must keep the order db, dx, prt, descr,
        ''' barcode, lcn, area.
        ''' </summary>
        Public Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateProdLcnDX
            Return MyBase.Channel.UpdateProdLcnDX(db, dx, prt, descr, barcode, lcn, area)
        End Function
        
        ''' <summary>
        ''' The DataSet is serialized into the request, so changes the service makes are never seen
        ''' in the caller's ds; only the returned DataSet carries them.
        ''' </summary>
        Public Function GetXDS(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetXDS
            Return MyBase.Channel.GetXDS(ds, db, TableName, Index1, Index2)
        End Function
        
        ''' <summary>
        ''' The whole DataSet is serialized into one request, so a large set needs a binding whose
        ''' message size limits allow it.
        ''' </summary>
        Public Function UpdateDS(ByVal ds As System.Data.DataSet, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateDS
            Return MyBase.Channel.UpdateDS(ds, db)
        End Function
        
        ''' <summary>
        ''' GetSQLDS and GetSQLDX take the same two Strings and differ only in returning a DataSet
        ''' versus a String.
        ''' </summary>
        Public Function GetSQLDS(ByVal strSql As String, ByVal strCon As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetSQLDS
            Return MyBase.Channel.GetSQLDS(strSql, strCon)
        End Function
        
        Public Function GetSQLDX(ByVal strSql As String, ByVal strCon As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetSQLDX
            Return MyBase.Channel.GetSQLDX(strSql, strCon)
        End Function
        
        ''' <summary>
        ''' Despite its name, ds is a String here, so a DataSet must be turned into text by the
        ''' caller before this call.
        ''' </summary>
        Public Function UpdateSQLDS(ByVal ds As String, ByVal strCon As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateSQLDS
            Return MyBase.Channel.UpdateSQLDS(ds, strCon)
        End Function
        
        ''' <summary>
        ''' The only operation with no arguments, so calling it exercises endpoint and binding
        ''' without depending on any data.
        ''' </summary>
        Public Function AVersion() As String Implements TalviTo.PeachWebServer.OnlineSoap.AVersion
            Return MyBase.Channel.AVersion()
        End Function
        
        ''' <summary>
        ''' dxUpdateGI and the seven methods after it share the signature dx, DBLocation, PostingUID
        ''' and differ only in the operation called, so choosing the wrong one compiles without
        ''' complaint.
        ''' </summary>
        Public Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateGI
            ' PostingUID is a Double, so an identifier above 2^53 cannot be held exactly:
            ' 9007199254740993 arrives as 9007199254740992.
            Return MyBase.Channel.dxUpdateGI(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateIE
            Return MyBase.Channel.dxUpdateIE(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateSO
            Return MyBase.Channel.dxUpdateSO(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateCO
            Return MyBase.Channel.dxUpdateCO(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdatePOS
            Return MyBase.Channel.dxUpdatePOS(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateCR
            Return MyBase.Channel.dxUpdateCR(dx, DBLocation, PostingUID)
        End Function
        
        Public Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateSP
            Return MyBase.Channel.dxUpdateSP(dx, DBLocation, PostingUID)
        End Function
        
        ''' <summary>
        ''' Last of the dxUpdate family; like the others it returns the service's String reply
        ''' unchanged.
        ''' </summary>
        Public Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String Implements TalviTo.PeachWebServer.OnlineSoap.dxUpdateGIM
            Return MyBase.Channel.dxUpdateGIM(dx, DBLocation, PostingUID)
        End Function
        
        ''' <summary>
        ''' This method creates no file itself; filename and AppendYN are forwarded untouched and
        ''' their meaning is up to the service.
        ''' </summary>
        Public Function CreateCSV(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean) As String Implements TalviTo.PeachWebServer.OnlineSoap.CreateCSV
            Return MyBase.Channel.CreateCSV(filename, DBLocation, dx, AppendYN)
        End Function
        
        Public Function CheckVELVATIXDatav30(ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.CheckVELVATIXDatav30
            Return MyBase.Channel.CheckVELVATIXDatav30(DBLocation)
        End Function
        
        ''' <summary>
        ''' GetCDX takes a search SQL and a separate count SQL; both are sent as given.
        ''' </summary>
        Public Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetCDX
            Return MyBase.Channel.GetCDX(SrchSQL, CountSQL, DBLocation, db)
        End Function
        
        Public Function GetCatalogListDX(ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetCatalogListDX
            Return MyBase.Channel.GetCatalogListDX(DBLocation)
        End Function
        
        Public Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetFieldsDX
            Return MyBase.Channel.GetFieldsDX(SrchSQL, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' Order here is SrchSQL, SrchTbl, DBLocation, db; compare GetCData below.
        ''' </summary>
        Public Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetCDS
            Return MyBase.Channel.GetCDS(SrchSQL, SrchTbl, DBLocation, db)
        End Function
        
        Public Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateCDX
            Return MyBase.Channel.UpdateCDX(UpdateSQL, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' Here db comes before DBLocation, the reverse of GetCDS and GetCDX; both are Strings, so
        ''' swapping them compiles but sends each value to the wrong parameter.
        ''' </summary>
        Public Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetCData
            Return MyBase.Channel.GetCData(SrchSQL, CountSQL, SrchTbl, db, DBLocation)
        End Function
        
        ''' <summary>
        ''' Same leading arguments as GetCDX, with Make and Model appended at the end.
        ''' </summary>
        Public Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetCatalogs
            Return MyBase.Channel.GetCatalogs(SrchSQL, CountSQL, DBLocation, db, Make, Model)
        End Function
        
        Public Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetProductStatus
            Return MyBase.Channel.GetProductStatus(dx, WHArea, CustCode, DBLocation)
        End Function
        
        ''' <summary>
        ''' Same signature as GetProductStatus above, so the two calls are distinguished only by the
        ''' operation name.
        ''' </summary>
        Public Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetProductRefStatus
            Return MyBase.Channel.GetProductRefStatus(dx, WHArea, CustCode, DBLocation)
        End Function
        
        ''' <summary>
        ''' DataSet form of GetProductStatus; the result comes back in the returned DataSet, not in
        ''' ds.
        ''' </summary>
        Public Function GetProductStatusDS(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetProductStatusDS
            Return MyBase.Channel.GetProductStatusDS(ds, WHArea, CustCode, DBLocation)
        End Function
        
        Public Function GetProductPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetProductPriceDX
            Return MyBase.Channel.GetProductPriceDX(SrchSQL, WHArea, DBLocation, SearchRecords, CustCode)
        End Function
        
        ''' <summary>
        ''' Same as GetProductPriceDX with a trailing Qty, which is an Integer, so fractional
        ''' quantities cannot be sent.
        ''' </summary>
        Public Function GetProductQtyPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetProductQtyPriceDX
            Return MyBase.Channel.GetProductQtyPriceDX(SrchSQL, WHArea, DBLocation, SearchRecords, CustCode, Qty)
        End Function
        
        ''' <summary>
        ''' ds is a String despite its name, unlike UpdateCustomerOrderDS, which takes a real
        ''' DataSet.
        ''' </summary>
        Public Function UpdateSupplierOrderDX(ByVal ds As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateSupplierOrderDX
            Return MyBase.Channel.UpdateSupplierOrderDX(ds, DBLocation)
        End Function
        
        Public Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateCustomerOrderDX
            Return MyBase.Channel.UpdateCustomerOrderDX(dx, DBLocation)
        End Function
        
        ''' <summary>
        ''' DataSet counterpart of UpdateCustomerOrderDX; the whole set is serialized into the
        ''' request.
        ''' </summary>
        Public Function UpdateCustomerOrderDS(ByVal ds As System.Data.DataSet, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateCustomerOrderDS
            Return MyBase.Channel.UpdateCustomerOrderDS(ds, DBLocation)
        End Function
        
        Public Function UpdateCustomerInvoiceDX(ByVal ds As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateCustomerInvoiceDX
            Return MyBase.Channel.UpdateCustomerInvoiceDX(ds, DBLocation)
        End Function
        
        Public Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdatePartList
            Return MyBase.Channel.UpdatePartList(dx, DBLocation)
        End Function
        
        Public Function GetRefPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetRefPartsDX
            Return MyBase.Channel.GetRefPartsDX(Part, FromPart, Brand, DBLocation, MaxRecs)
        End Function
        
        ''' <summary>
        ''' Same as GetRefPartsDX with db added as the last argument.
        ''' </summary>
        Public Function GetRefPartsSQLDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetRefPartsSQLDX
            Return MyBase.Channel.GetRefPartsSQLDX(Part, FromPart, Brand, DBLocation, MaxRecs, db)
        End Function
        
        ''' <summary>
        ''' ProductIP sits before MaxRecs here, so arguments copied from a GetRefPartsDX call must
        ''' be reordered.
        ''' </summary>
        Public Function GetSCAPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetSCAPartsDX
            Return MyBase.Channel.GetSCAPartsDX(Part, FromPart, Brand, DBLocation, ProductIP, MaxRecs)
        End Function
        
        Public Function GetPartAndRefDX(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetPartAndRefDX
            Return MyBase.Channel.GetPartAndRefDX(PartSQL, RefSQL, DBLocation, MaxRecs)
        End Function
        
        Public Function GetPartQty(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetPartQty
            Return MyBase.Channel.GetPartQty(dx, Brand, DBLocation)
        End Function
        
        Public Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetDX
            Return MyBase.Channel.GetDX(SrchSQL, DBLocation, db)
        End Function
        
        Public Function GetXMLData(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetXMLData
            Return MyBase.Channel.GetXMLData(SrchSQL, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' Returns Object, unlike the String-returning GetDX and GetPDX beside it, so the caller
        ''' must check the runtime type.
        ''' </summary>
        Public Function GetDSX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As Object Implements TalviTo.PeachWebServer.OnlineSoap.GetDSX
            Return MyBase.Channel.GetDSX(SrchSQL, DBLocation, db)
        End Function
        
        Public Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetPDX
            Return MyBase.Channel.GetPDX(SrchSQL, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' PBO and SearchRecords are both Integers next to each other; swapping them compiles but
        ''' changes what the service receives.
        ''' </summary>
        Public Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetVELVATIXData
            Return MyBase.Channel.GetVELVATIXData(SrchSQL, SrchTbl, DBLocation, PBO, SearchRecords)
        End Function
        
        Public Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetProductPriceDS
            Return MyBase.Channel.GetProductPriceDS(SrchSQL, SrchTbl, DBLocation, CustCode, SearchRecords)
        End Function
        
        Public Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As System.Data.DataSet Implements TalviTo.PeachWebServer.OnlineSoap.GetPDAStocktake
            Return MyBase.Channel.GetPDAStocktake(SrchSQL, DBLocation, SearchRecords, WHArea)
        End Function
        
        Public Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateF11
            Return MyBase.Channel.UpdateF11(dx, StoreCode, DBLocation)
        End Function
        
        ''' <summary>
        ''' GetRecordCount is forwarded as a Boolean; how it changes the reply is defined by the
        ''' service.
        ''' </summary>
        Public Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetF11
            Return MyBase.Channel.GetF11(SrchSQL, DBLocation, GetRecordCount)
        End Function
        
        ''' <summary>
        ''' receivedx and receiverefdx share GetF11's signature and are told apart only by operation
        ''' name.
        ''' </summary>
        Public Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String Implements TalviTo.PeachWebServer.OnlineSoap.receivedx
            Return MyBase.Channel.receivedx(SrchSQL, DBLocation, GetRecordCount)
        End Function
        
        Public Function receiverefdx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String Implements TalviTo.PeachWebServer.OnlineSoap.receiverefdx
            Return MyBase.Channel.receiverefdx(SrchSQL, DBLocation, GetRecordCount)
        End Function
        
        ''' <summary>
        ''' dxIndexName and dxIndexCount are forwarded separately; nothing here checks that the
        ''' count matches the named index.
        ''' </summary>
        Public Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateDX
            Return MyBase.Channel.UpdateDX(dx, dxTable, dxIndexName, dxIndexCount, StoreCode, DBLocation)
        End Function
        
        Public Function UpdateDXData(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateDXData
            Return MyBase.Channel.UpdateDXData(dx, dxTable, dbLocation, db)
        End Function
        
        ''' <summary>
        ''' Six String parameters: UID, Db, dxTable, DBLocation, FldName, NewValue must be passed in
        ''' exactly this order, since a mix-up still compiles.
        ''' </summary>
        Public Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateUID
            Return MyBase.Channel.UpdateUID(UID, Db, dxTable, DBLocation, FldName, NewValue)
        End Function
        
        ''' <summary>
        ''' AddCustomer, AddProduct and AddSupplier share the pattern code, DBLocation, db and
        ''' differ only in the operation called.
        ''' </summary>
        Public Function AddCustomer(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.AddCustomer
            Return MyBase.Channel.AddCustomer(CustCode, DBLocation, db)
        End Function
        
        Public Function AddProduct(ByVal Part As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.AddProduct
            Return MyBase.Channel.AddProduct(Part, DBLocation, db)
        End Function
        
        Public Function AddSupplier(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.AddSupplier
            Return MyBase.Channel.AddSupplier(SuppCode, DBLocation, db)
        End Function
        
        Public Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.GetIDX
            Return MyBase.Channel.GetIDX(ID, DBLocation, db)
        End Function
        
        ''' <summary>
        ''' The whole DataSet is serialized into the request, and only the service's String reply
        ''' comes back.
        ''' </summary>
        Public Function UpdateVELVATIXData(ByVal ds As System.Data.DataSet, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdateVELVATIXData
            Return MyBase.Channel.UpdateVELVATIXData(ds, db)
        End Function
        
        ''' <summary>
        ''' The SQL text is forwarded verbatim, like GetPBSSQL, but the reply is a String instead of
        ''' a DataSet.
        ''' </summary>
        Public Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String Implements TalviTo.PeachWebServer.OnlineSoap.UpdatePBSSQL
            Return MyBase.Channel.UpdatePBSSQL(SQL, db)
        End Function
    End Class
End Namespace
