Imports System.IO
Imports Xunit
Imports SAFTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' Closing a period through Execute("ClosePeriod", ...), the user answering on the console.
''' </summary>
Public Class ClosePeriodTests
    Inherits StandInTest
    Implements IDisposable

    ''' <summary>
    ''' Collects everything written to the console during a test, so ClosePeriod's prompts and
    ''' messages can be searched with Contains.
    ''' </summary>
    Private ReadOnly mOut As New StringWriter()
    ''' <summary>
    ''' The original console streams are saved before the constructor replaces Out. Dispose puts
    ''' them back; xUnit builds a new instance for each test and disposes it afterwards.
    ''' </summary>
    Private ReadOnly mOldIn As TextReader = Console.In
    Private ReadOnly mOldOut As TextWriter = Console.Out

    Public Sub New()
        Console.SetOut(mOut)
        ' Documents 1 and 3 fall before the close date 2026-12-01 that Close passes, and document
        ' 2 falls after it, so document 2 must stay uncertified in every test.
        Exec("INSERT INTO GDocument (ID, RefType, DealDate, IsCertified, DealState) VALUES " &
             "(1, 'PDReceiptD', '2026-11-15T00:00:00', 0, ''), (2, 'DDMovement', '2027-01-05T00:00:00', 0, ''), (3, 'SDInvoice', '2026-11-20T00:00:00', 0, '')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetIn(mOldIn)
        Console.SetOut(mOldOut)
    End Sub

    ''' <summary>Closes SystemName at 2026-12-01, the user answering Answer.</summary>
    Private Function Close(ByVal SystemName As String, Optional ByVal Answer As String = "y", Optional ByVal WithCallBack As Boolean = True) As Object
        ' The answer and a line feed are queued on Console.In before Execute runs, so any question
        ' asked during ClosePeriod reads this answer.
        Console.SetIn(New StringReader(Answer & vbLf))
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p, "SAFConnect") = Conn
        ParamsValue(p, "SystemName") = SystemName
        ParamsValue(p, "CloseDate") = #12/1/2026#
        If WithCallBack Then ParamsValue(p, "CallBack") = New SAFConsoleCallback()
        Return Execute("ClosePeriod", p)
    End Function

    ''' <summary>
    ''' The fixed date is stored as an OLE Automation date number, so tests compare it with
    ''' ToOADate. It stays Nothing until a close succeeds.
    ''' </summary>
    Private Function DateFixed(ByVal SystemName As String) As Object
        Return Conn.GetOption(0, "DateFixed", SystemName)
    End Function

    <Fact>
    Public Sub ClosingStoreCertifiesEarlierDocumentsAfterAYes()
        ' Closing Store certifies only document 1. Document 3 stays at 0 until Sales or Booking is
        ' closed.
        Assert.True(Close("Store"))
        Assert.Contains("Some store documents before 12/01/2026", mOut.ToString())
        Assert.Equal(1, Value("SELECT IsCertified FROM GDocument WHERE ID = 1"))
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 2"))
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 3"))
        Assert.Equal(#12/1/2026#.ToOADate(), CDbl(DateFixed("Store")))
    End Sub

    <Fact>
    Public Sub ClosePeriodBranches()
        ' Answered No: nothing changes.
        Assert.False(Close("Store", "n"))
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 1"))
        Assert.Null(DateFixed("Store"))

        ' Reserved documents stop it with a message.
        Exec("UPDATE GDocument SET DealState = 'R' WHERE ID = 1")
        Assert.False(Close("Store"))
        Assert.Contains("There are reserved documents in this period!", mOut.ToString())
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 1"))

        ' No uncertified documents: closed without a question.
        Assert.True(Close("Bank", "n"))
        Assert.NotNull(DateFixed("Bank"))

        ' No CallBack, an unknown system.
        Assert.False(Close("Sales", "y", False))
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 3"))
        Assert.False(Close("Nowhere"))
        Assert.Null(DateFixed("Nowhere"))
    End Sub

    <Fact>
    Public Sub ClosingBookingClosesTheOpenModulesFirst()
        Exec("INSERT INTO BBooking (DealDate, IsCertified) VALUES ('2026-11-30T00:00:00', 0)")
        ' Wages is already fixed past the close date, so closing Booking must leave its 2026-12-31
        ' date as it is.
        Conn.SetOption(0, "DateFixed", "Wages", #12/31/2026#.ToOADate())
        ' Three yes answers are queued, one for each question that may come up while Booking
        ' closes the modules still open.
        Console.SetIn(New StringReader("y" & vbLf & "y" & vbLf & "y" & vbLf))
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p, "SAFConnect") = Conn
        ParamsValue(p, "SystemName") = "Booking"
        ParamsValue(p, "CloseDate") = #12/1/2026#
        ParamsValue(p, "CallBack") = New SAFConsoleCallback()
        Assert.True(Execute("ClosePeriod", p))
        For Each systemName As String In {"Booking", "Store", "Bank", "Purchase", "Sales", "CapitalAssets", "BookingOrder"}
            Assert.Equal(#12/1/2026#.ToOADate(), CDbl(DateFixed(systemName)))
        Next
        Assert.Equal(#12/31/2026#.ToOADate(), CDbl(DateFixed("Wages")))
        Assert.Equal(1, Value("SELECT IsCertified FROM BBooking"))
        Assert.Equal(1, Value("SELECT IsCertified FROM GDocument WHERE ID = 3"))

        ' A module is closed already when Booking is fixed past the date: nothing is checked.
        Exec("UPDATE GDocument SET IsCertified = 0")
        Conn.SetOption(0, "DateFixed", "Booking", #12/31/2026#.ToOADate())
        Assert.True(Close("Sales", "n", False))
        Assert.Equal(0, Value("SELECT IsCertified FROM GDocument WHERE ID = 3"))
    End Sub

End Class
