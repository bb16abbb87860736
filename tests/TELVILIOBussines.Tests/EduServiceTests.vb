Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports TELVILIO.vn.zenritix.torneno

Public Class EduServiceTests
    Implements IDisposable

    ''' <summary>
    ''' The stub server is created in the constructor and stopped in Dispose, so every test gets its
    ''' own server on its own port with its own data folder.
    ''' </summary>
    Private ReadOnly mServer As EduServiceStub.Server
    Private ReadOnly mUrl As String

    Public Sub New()
        ' A GUID-named folder under the temp path keeps repeated or parallel runs from reading
        ' each other's CSV files.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "eduservice-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' B100 has no item rows, B200 has one loan, and B300 has a 50000 fine plus a loan, while
        ' B999 is in neither file; every assertion below relies on these rows.
        File.WriteAllLines(Path.Combine(folder, "patrons.csv"), {"Barcode,Name", "B100,Hoa", "B200,Minh", "B300,Lan"})
        File.WriteAllLines(Path.Combine(folder, "items.csv"), {"Barcode,Kind,Title,Amount", "B200,Loan,Dai so,0", "B300,Fine,Mat sach,50000", "B300,Loan,Vat ly,0"})
        ' Binding to port 0 lets the OS choose a free port, which is read and then released so the
        ' stub can bind the same number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        mServer = New EduServiceStub.Server(port, folder)
        mServer.Start()
        mUrl = "http://127.0.0.1:" & port & "/EduService.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Stop()
    End Sub

    ''' <summary>
    ''' A new proxy per call keeps event handlers and settings from carrying over between calls.
    ''' </summary>
    Private Function Proxy() As EduService
        Return New EduService With {.Url = mUrl}
    End Function

    <Fact>
    Public Sub ClearsOnlyAPatronWithNothingOpen()
        ' B100 has nothing open and qualifies, and B200 is blocked by its loan. Unknown B999 comes
        ' back False rather than as an exception.
        Assert.True(Proxy().CheckLibraryQualification("B100"))
        Assert.False(Proxy().CheckLibraryQualification("B200"))
        Assert.False(Proxy().CheckLibraryQualification("B999"))
    End Sub

    <Fact>
    Public Async Function AnswersThroughTheAsyncCompletionEvent() As Task
        Dim done As New TaskCompletionSource(Of Boolean)
        Dim svc As EduService = Proxy()
        AddHandler svc.CheckLibraryQualificationCompleted, Sub(s, e) done.TrySetResult(e.Result)
        svc.CheckLibraryQualificationAsync("B300")
        ' WhenAny returns the task that finishes first, so a completion event that never fires
        ' fails the test after 20 seconds instead of hanging it.
        Assert.Same(done.Task, Await Task.WhenAny(done.Task, Task.Delay(20000)))
        Assert.False(done.Task.Result)
    End Function

    <Fact>
    Public Sub ReturnsThePatronsClearanceData()
        Dim ds As DataSet = Proxy().GetLibraryQualificationData("B300")
        Assert.Equal("Lan", ds.Tables("Patron").Rows(0)("Name"))
        Assert.False(CBool(ds.Tables("Patron").Rows(0)("Qualified")))
        ' Both B300 rows come back (fine and loan) and B200's loan does not. The Select filter
        ' then picks the fine row out of the two.
        Assert.Equal(2, ds.Tables("Items").Rows.Count)
        Assert.Equal(50000D, CDec(ds.Tables("Items").Select("Kind = 'Fine'")(0)("Amount")))
        Dim unknown As DataSet = Proxy().GetLibraryQualificationData("B999")
        ' An unknown barcode still yields a Patron table, just with zero rows.
        Assert.Equal(0, unknown.Tables("Patron").Rows.Count)
    End Sub
End Class
