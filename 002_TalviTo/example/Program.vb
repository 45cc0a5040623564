Imports System.IO
Imports TalviTo.PeachWebServer

' TalviTo example: call the running Online service through OnlineSoapClient (endpoint "OnlineSoap" in
' TalviToExample.exe.config), ask its version and post one goods-in transaction (dxUpdateGI).
'   mono TalviToExample.exe <data folder> [<dx file>] [<service address>]
' Without a dx file it posts 10 of part A100 received from supplier S01 (both must exist in the data folder).
Module Program

    Const GoodsIn As String =
        "SuppCode~_InvNo~_DueDate~_SubTotal~_SalesTax~_Total~_Name~_EnterBy~_BackOrders~_UserID~|S01~_INV1~_15/03/2024~_50~_5~_55~_Acme Supplies~_EX~_1~_EX" &
        "~~Part~_Desc~_Ord~_Supp~_PreTax~_Nett~_SalesTax~_StoredPart~|A100~_Widget~_0~_10~_5~_50~_5~_A100"

    Function Main(args As String()) As Integer
        If args.Length = 0 Then Console.WriteLine("usage: TalviToExample.exe <data folder> [<dx file>] [<service address>]") : Return 2
        Dim client As OnlineSoapClient = If(args.Length > 2, New OnlineSoapClient("OnlineSoap", args(2)), New OnlineSoapClient())
        Try
            Console.WriteLine("Service: " & client.Endpoint.Address.ToString())
            Console.WriteLine("AVersion: " & client.AVersion())
            Dim dx As String = If(args.Length > 1 AndAlso args(1) <> "", File.ReadAllText(args(1)).Trim(), GoodsIn)
            Dim answer As String = client.dxUpdateGI(dx, Path.GetFullPath(args(0)), 0)
            Console.WriteLine("dxUpdateGI: " & answer)
            client.Close()
            Return If(answer.StartsWith("!"), 1, 0)
        Catch ex As Exception
            client.Abort()
            Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
            Return 1
        End Try
    End Function

End Module
