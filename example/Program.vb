Imports SAFTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' Does the server's part of closing a period: dotnet run --project example -- &lt;database file&gt;
''' &lt;SystemName&gt; &lt;CloseDate&gt;. The user answers the module's questions on the console.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 for a wrong argument count, 1 when ClosePeriod reports failure and 0 when it
    ''' succeeds.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.WriteLine("usage: dotnet run --project example -- <database file> <SystemName> <CloseDate yyyy-MM-dd>")
            Return 2
        End If
        Dim server As New SAFServer(args(0))
        Dim conn As New SAFConnect(server, 1)
        ' ClosePeriod copies attribute 8 into its module-wide language setting before it builds
        ' any messages.
        conn.Attributes(8) = SAFLanguageEnum.SL_ENG

        Dim params As ISAFParams = server.newISAFParams()
        ParamsValue(params, "SAFConnect") = conn
        ParamsValue(params, "SystemName") = args(1)
        ' With the invariant culture, a yyyy-MM-dd date parses the same on any locale.
        ParamsValue(params, "CloseDate") = Date.Parse(args(2), Globalization.CultureInfo.InvariantCulture)
        ParamsValue(params, "CallBack") = New SAFConsoleCallback()

        ' For "Booking", ClosePeriod first closes each other module whose DateFixed is earlier
        ' than CloseDate.
        Dim result As Object = Execute("ClosePeriod", params)
        Console.WriteLine("ClosePeriod: " & CStr(result))
        ' ClosePeriod stores DateFixed as an OA date number, so it is converted back with
        ' FromOADate.
        Dim fixedDate As Object = conn.GetOption(0, "DateFixed", args(1))
        Console.WriteLine("DateFixed " & args(1) & ": " & If(fixedDate Is Nothing, "(not set)",
                          Date.FromOADate(CDbl(fixedDate)).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)))
        Return If(CBool(result), 0, 1)
    End Function

End Module
