Imports System.Globalization
Imports SAFTypeLib

''' <summary>
''' Each test runs in the invariant culture, whatever the machine's.
''' </summary>
Public MustInherit Class CultureFixedTest

    Protected Sub New()
        System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture
    End Sub

End Class

''' <summary>
''' A fresh stand-in server over an in-memory database for each test, with user 1 connected in
''' English, as the ERP server hands them to the module.
''' </summary>
Public MustInherit Class StandInTest
    Inherits CultureFixedTest

    Protected ReadOnly Server As SAFServer
    Protected ReadOnly Conn As SAFConnect

    Protected Sub New()
        Server = New SAFServer(":memory:")
        Conn = New SAFConnect(Server, 1)
        Conn.Attributes(8) = SAFLanguageEnum.SL_ENG
    End Sub

    ''' <summary>Runs each statement through the connection.</summary>
    Protected Sub Exec(ParamArray Statements() As String)
        For Each s As String In Statements
            Conn.ExecuteSQL(s)
        Next
    End Sub

    ''' <summary>The first column of the first row of a query.</summary>
    Protected Function Value(ByVal SQL As String) As Object
        Dim obj As ISAFObject = Server.InitObject(SQL)
        For Each f As ISAFField In obj.Fields
            Return obj.Field(f.Name)
        Next
        Return Nothing
    End Function

End Class
