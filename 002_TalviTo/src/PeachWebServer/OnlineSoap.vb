Namespace PeachWebServer

    ''' <summary>
    ''' The attributes mark this interface as generated from the service description, so hand edits
    ''' here are overwritten when the reference is updated. ConfigurationName must equal the
    ''' contract value of the client endpoint in the config file. Otherwise the channel factory
    ''' finds no endpoint for this contract.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="PeachWebServer.OnlineSoap")> _
    Public Interface OnlineSoap

        ''' <summary>
        ''' Every operation in this interface follows the same pattern. The Action string is what
        ''' the server matches to choose the method, so it must stay exactly as the service
        ''' publishes it. The function name also names the request and response wrapper elements, so
        ''' renaming the function breaks calls as surely as changing the Action. ReplyAction "*"
        ''' lets the client accept the reply whatever action header it carries.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPBSSQL", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetPBSSQL(ByVal SQL As String, ByVal db As String) As System.Data.DataSet

        ''' <summary>
        ''' The contract sets no Namespace, so its request and reply wrapper elements use the WCF
        ''' default tempuri namespace, which is also the prefix of each Action. Only synchronous
        ''' methods are declared, so each call blocks its thread until the reply or a fault arrives.
        ''' All four parameters here are Strings, so a call that swaps tbl and Location still
        ''' compiles and sends each value under the other's element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateLocationStocktake", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateLocationStocktake(ByVal xmlp As String, ByVal tbl As String, ByVal DBLocation As String, ByVal Location As String) As String

        ''' <summary>
        ''' SearchRecords is an Integer, a value type, so it cannot be Nothing and is written into
        ''' every request. A caller that leaves it at its default sends 0, and values are limited to
        ''' the Int32 range.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetLocationStocktake", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetLocationStocktake(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal Location As String, ByVal SearchRecords As Integer) As String

        ''' <summary>
        ''' The serializer escapes xmlp as plain text, so markup such as &lt;Row&gt; goes on the
        ''' wire as &amp;lt;Row&amp;gt; and arrives as the same characters, not as child elements of
        ''' the request. AddCount is written as the XML text true or false.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdatePDAStocktake", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdatePDAStocktake(ByVal xmlp As String, ByVal DBLocation As String, ByVal WHArea As String, ByVal AddCount As Boolean) As String

        ''' <summary>
        ''' GetLDX has the same three String parameters, in the same order, as GetFieldsDX, GetDX,
        ''' GetXMLData, GetDSX and GetPDX, so calling the wrong one compiles without complaint. Text
        ''' such as Qty &lt; 5 in SrchSQL is escaped by the serializer and arrives unchanged, so
        ''' callers do not escape it themselves.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetLDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetLDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' The result is typed Object, which XmlSerializer maps to xsd:anyType. No XmlInclude types
        ''' are declared, so a reply with a simple xsi:type such as string comes back as that
        ''' primitive, and structured content comes back as an array of XmlNode. Callers must check
        ''' the runtime type before casting.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ImportDTSProducts", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function ImportDTSProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object

        ''' <summary>
        ''' ImportProducts takes the same parameters and returns the same Object result as
        ''' ImportDTSProducts, so the same runtime type check applies. The two differ only in Action
        ''' and wrapper names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ImportProducts", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function ImportProducts(ByVal db As String, ByVal fle As String, ByVal CreateNew As Boolean) As Object

        ''' <summary>
        ''' CancelTask is a Boolean, so every request carries it as true or false and there is no
        ''' request form without it. The Object result needs the same type check as the import
        ''' operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/DisplayProgress", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function DisplayProgress(ByVal TaskID As String, ByVal CancelTask As Boolean) As Object

        ''' <summary>
        ''' All seven parameters are Strings, so the compiler cannot catch a transposed pair such as
        ''' barcode and lcn. Named arguments at the call site, for example lcn:= and area:=, guard
        ''' against that.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateProdLcnDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateProdLcnDX(ByVal db As String, ByVal dx As String, ByVal prt As String, ByVal descr As String, ByVal barcode As String, ByVal lcn As String, ByVal area As String) As String

        ''' <summary>
        ''' A DataSet serializes through IXmlSerializable as an inline schema followed by a
        ''' DiffGram. The ds sent here therefore carries each row's state and original values.
        ''' Calling AcceptChanges before the call marks every row as Unchanged in what is sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetXDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetXDS(ByVal ds As System.Data.DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As System.Data.DataSet

        ''' <summary>
        ''' The DiffGram rule from GetXDS applies here too. A ds whose changes were accepted before
        ''' the call arrives with no Added, Modified or Deleted rows.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateDS(ByVal ds As System.Data.DataSet, ByVal db As String) As String

        ''' <summary>
        ''' GetSQLDS and GetSQLDX take the same two Strings. This one returns a DataSet with its
        ''' schema, so the client gets typed tables rather than a String it must interpret itself.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetSQLDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetSQLDS(ByVal strSql As String, ByVal strCon As String) As System.Data.DataSet

        ''' <summary>
        ''' The reply element here holds one string. The client gets back only text and must turn it
        ''' into rows itself if it needs them.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetSQLDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetSQLDX(ByVal strSql As String, ByVal strCon As String) As String

        ''' <summary>
        ''' Here ds is a String, not the DataSet that UpdateDS takes. With Option Strict On, passing
        ''' a DataSet is a compile error. With Option Strict Off, the implicit conversion fails at
        ''' run time with an InvalidCastException.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateSQLDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateSQLDS(ByVal ds As String, ByVal strCon As String) As String

        ''' <summary>
        ''' AVersion has no parameters, so its request body is an empty wrapper element. That makes
        ''' it a cheap first call for confirming that the endpoint and binding resolve.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/AVersion", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function AVersion() As String

        ''' <summary>
        ''' dxUpdateGI and the seven operations after it, through dxUpdateGIM, share one signature:
        ''' dx, DBLocation and a Double PostingUID. A Double holds integers exactly only up to 2^53,
        ''' so a Long of 9,007,199,254,740,993 converted for this call is sent as
        ''' 9,007,199,254,740,992.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateGI", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateGI(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        ''' <summary>
        ''' This has the same shape as dxUpdateGI. Because the eight signatures match, a call to the
        ''' wrong member compiles cleanly, and the method name is the only check at the call site.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateIE", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateIE(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateSO", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateSO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateCO", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateCO(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        ''' <summary>
        ''' XmlSerializer writes a Double in round-trip form, so the binary value of PostingUID
        ''' survives the wire exactly. Any precision loss happens earlier, when the caller converts
        ''' a Long or Decimal to Double.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdatePOS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdatePOS(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateCR", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateCR(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateSP", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateSP(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        ''' <summary>
        ''' This is the last member of the family that shares dx, DBLocation and PostingUID. A new
        ''' member needs its own attribute pair, like those above.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/dxUpdateGIM", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function dxUpdateGIM(ByVal dx As String, ByVal DBLocation As String, ByVal PostingUID As Double) As String

        ''' <summary>
        ''' The client checks nothing in filename, so the text the caller supplies is exactly what
        ''' the service receives. AppendYN is a Boolean and travels as true or false.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CreateCSV", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function CreateCSV(ByVal filename As String, ByVal DBLocation As String, ByVal dx As String, ByVal AppendYN As Boolean) As String

        ''' <summary>
        ''' Only DBLocation is sent, so the request wrapper holds a single String element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/CheckVELVATIXDatav30", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function CheckVELVATIXDatav30(ByVal DBLocation As String) As String

        ''' <summary>
        ''' SrchSQL and CountSQL travel together in one request. Both are Strings, so swapping them
        ''' at the call site compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetCDX(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' Like CheckVELVATIXDatav30, this takes DBLocation alone. The request bodies of the two
        ''' differ only in the wrapper name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCatalogListDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetCatalogListDX(ByVal DBLocation As String) As String

        ''' <summary>
        ''' The parameters match GetLDX and the other three-String queries, so the method name alone
        ''' tells them apart at the call site.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetFieldsDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetFieldsDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' Here DBLocation comes before db, while GetCData puts db before DBLocation. Both are
        ''' Strings, so positional calls copied between the two silently exchange the values.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetCDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal db As String) As System.Data.DataSet

        ''' <summary>
        ''' The contract declares no FaultContract, so a fault raised by the service reaches the
        ''' caller as a plain FaultException rather than as a typed detail object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateCDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateCDX(ByVal UpdateSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' db precedes DBLocation here, which is the reverse of GetCDS and GetCDX.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCData", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetCData(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal SrchTbl As String, ByVal db As String, ByVal DBLocation As String) As System.Data.DataSet

        ''' <summary>
        ''' All six parameters are Strings, and Make and Model follow db, so positional calls must
        ''' keep exactly this order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetCatalogs", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetCatalogs(ByVal SrchSQL As String, ByVal CountSQL As String, ByVal DBLocation As String, ByVal db As String, ByVal Make As String, ByVal Model As String) As String

        ''' <summary>
        ''' GetProductStatus and GetProductRefStatus have identical parameter lists, so only the
        ''' method chosen decides which operation runs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductStatus", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' This has the same four Strings in the same order as GetProductStatus, with WHArea and
        ''' CustCode between dx and DBLocation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductRefStatus", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductRefStatus(ByVal dx As String, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' Both the argument and the result are DataSets, so the request and the reply each carry a
        ''' full schema. Large inputs double the traffic compared with the String operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductStatusDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductStatusDS(ByVal ds As System.Data.DataSet, ByVal WHArea As String, ByVal CustCode As String, ByVal DBLocation As String) As System.Data.DataSet

        ''' <summary>
        ''' CustCode comes after SearchRecords here. GetProductPriceDS puts CustCode before
        ''' SearchRecords, so code moving between the two must reorder the arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductPriceDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String) As String

        ''' <summary>
        ''' This adds the Integer Qty after CustCode and otherwise matches GetProductPriceDX. Qty
        ''' cannot be omitted and defaults to 0 if left unset.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductQtyPriceDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductQtyPriceDX(ByVal SrchSQL As String, ByVal WHArea As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal CustCode As String, ByVal Qty As Integer) As String

        ''' <summary>
        ''' The first parameter is a String named ds, while UpdateCustomerOrderDX names its String
        ''' parameter dx. The element names on the wire differ accordingly, so requests built by
        ''' hand must use each name as it stands.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateSupplierOrderDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateSupplierOrderDX(ByVal ds As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' This takes a String. UpdateCustomerOrderDS below takes a DataSet for the same position.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateCustomerOrderDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateCustomerOrderDX(ByVal dx As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' The DataSet form sends a schema and DiffGram row states, as described at GetXDS, where
        ''' the DX form sends only a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateCustomerOrderDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateCustomerOrderDS(ByVal ds As System.Data.DataSet, ByVal DBLocation As String) As String

        ''' <summary>
        ''' Like UpdateSupplierOrderDX, this names its String parameter ds rather than dx.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateCustomerInvoiceDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateCustomerInvoiceDX(ByVal ds As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' UpdatePartList takes dx and DBLocation in that order. The same two-element request shape
        ''' is shared with the customer order and invoice updates.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdatePartList", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdatePartList(ByVal dx As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' MaxRecs is an Integer and comes last. GetRefPartsSQLDX adds db after it, and
        ''' GetSCAPartsDX puts ProductIP before it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetRefPartsDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetRefPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String

        ''' <summary>
        ''' This matches GetRefPartsDX with db appended, so the first five arguments line up
        ''' position for position.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetRefPartsSQLDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetRefPartsSQLDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal MaxRecs As Integer, ByVal db As String) As String

        ''' <summary>
        ''' ProductIP sits between DBLocation and MaxRecs. Positional calls copied from
        ''' GetRefPartsDX would pass the wrong values here.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetSCAPartsDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetSCAPartsDX(ByVal Part As String, ByVal FromPart As String, ByVal Brand As String, ByVal DBLocation As String, ByVal ProductIP As String, ByVal MaxRecs As Integer) As String

        ''' <summary>
        ''' Two query Strings, PartSQL and RefSQL, travel in one request, followed by DBLocation and
        ''' the Integer MaxRecs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPartAndRefDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetPartAndRefDX(ByVal PartSQL As String, ByVal RefSQL As String, ByVal DBLocation As String, ByVal MaxRecs As Integer) As String

        ''' <summary>
        ''' Brand sits between dx and DBLocation, and all three are Strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPartQty", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetPartQty(ByVal dx As String, ByVal Brand As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' This matches GetLDX, GetXMLData and GetPDX in signature and String result, so the method
        ''' name alone selects the operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' The String result is escaped text inside the reply element. Any markup it contains
        ''' arrives as characters and must be parsed by the caller.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetXMLData", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetXMLData(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' Unlike its neighbours, GetDSX returns Object, so the runtime type check described at
        ''' ImportDTSProducts applies here.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetDSX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetDSX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As Object

        ''' <summary>
        ''' This has the same three Strings and the same String result as GetDX.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetPDX(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' PBO and SearchRecords are adjacent Integers, so swapping them at the call site compiles
        ''' and sends each value under the other's element.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetVELVATIXData", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal PBO As Integer, ByVal SearchRecords As Integer) As System.Data.DataSet

        ''' <summary>
        ''' CustCode precedes SearchRecords here, which is the reverse of GetProductPriceDX.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetProductPriceDS", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetProductPriceDS(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, ByVal CustCode As String, ByVal SearchRecords As Integer) As System.Data.DataSet

        ''' <summary>
        ''' SearchRecords comes before WHArea, the reverse of the order in GetProductPriceDX.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetPDAStocktake", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetPDAStocktake(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal SearchRecords As Integer, ByVal WHArea As String) As System.Data.DataSet

        ''' <summary>
        ''' StoreCode sits between dx and DBLocation, and all three are Strings.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateF11", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateF11(ByVal dx As String, ByVal StoreCode As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' GetF11, receivedx and receiverefdx share this signature. GetRecordCount is a Boolean
        ''' sent on every call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetF11", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetF11(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        ''' <summary>
        ''' VB ignores case, so call sites accept any casing. The wire does not: the wrapper element
        ''' takes its lowercase name from this declaration, and XML names are case-sensitive.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/receivedx", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function receivedx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        ''' <summary>
        ''' This keeps the same lowercase rule as receivedx, and its parameters match GetF11.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/receiverefdx", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function receiverefdx(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal GetRecordCount As Boolean) As String

        ''' <summary>
        ''' dxIndexCount is an Integer between Strings, so it cannot be Nothing and is sent as 0 if
        ''' left unset.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateDX(ByVal dx As String, ByVal dxTable As String, ByVal dxIndexName As String, ByVal dxIndexCount As Integer, ByVal StoreCode As String, ByVal DBLocation As String) As String

        ''' <summary>
        ''' The parameter here is spelled dbLocation, not DBLocation. Parameter names become element
        ''' names, so this casing must stay as written.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateDXData", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateDXData(ByVal dx As String, ByVal dxTable As String, ByVal dbLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' Db is capitalised here, unlike db elsewhere, and NewValue is a String whatever the field
        ''' named by FldName holds. Values such as numbers or dates are therefore sent as text.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateUID", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateUID(ByVal UID As String, ByVal Db As String, ByVal dxTable As String, ByVal DBLocation As String, ByVal FldName As String, ByVal NewValue As String) As String

        ''' <summary>
        ''' AddCustomer, AddProduct and AddSupplier share one shape: a code, then DBLocation, then
        ''' db.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/AddCustomer", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function AddCustomer(ByVal CustCode As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' The same shape as AddCustomer, with Part as the first String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/AddProduct", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function AddProduct(ByVal Part As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' The same shape again, with SuppCode first.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/AddSupplier", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function AddSupplier(ByVal SuppCode As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' ID is a String, so numeric identifiers are passed as text.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/GetIDX", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function GetIDX(ByVal ID As String, ByVal DBLocation As String, ByVal db As String) As String

        ''' <summary>
        ''' The DataSet goes through the DiffGram serialization described at GetXDS, so the row
        ''' states at the moment of the call decide what is sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdateVELVATIXData", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdateVELVATIXData(ByVal ds As System.Data.DataSet, ByVal db As String) As String

        ''' <summary>
        ''' This takes the same two Strings as GetPBSSQL but returns a String instead of a DataSet.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/UpdatePBSSQL", ReplyAction:="*"), _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=True)> _
        Function UpdatePBSSQL(ByVal SQL As String, ByVal db As String) As String

    End Interface

End Namespace
