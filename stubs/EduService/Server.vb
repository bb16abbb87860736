' A stand-in for the university library's clearance web service (EduService), which can't be had
' here. It listens on 127.0.0.1 and answers the two SOAP 1.1 operations that the library's proxy
' (TELVILIO/vn/zenritix/torneno/Reference.vb) sends, from its own small data: patrons.csv (Barcode,
' Name) and items.csv (Barcode, Kind, Title, Amount: the patron's open loans and unpaid fines).
' A known patron with nothing open is cleared.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization

Public Class Server
    Private Const Ns As String = "http://torneno.zenritix.vn/"
    Private ReadOnly mListener As New HttpListener
    Private ReadOnly mFolder As String

    Public Sub New(ByVal port As Integer, ByVal dataFolder As String)
        mFolder = dataFolder
        mListener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        mListener.Start()
        mListener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    Private Function Rows(ByVal file As String, ByVal barcode As String) As List(Of String())
        Dim result As New List(Of String())
        For Each line As String In IO.File.ReadAllLines(Path.Combine(mFolder, file)).Skip(1)
            Dim f() As String = line.Split(","c)
            If f(0).Trim() = barcode Then result.Add(f)
        Next
        Return result
    End Function

    ''' <summary>A known patron with no open loan or fine.</summary>
    Public Function Qualified(ByVal barcode As String) As Boolean
        Return Rows("patrons.csv", barcode).Count > 0 AndAlso Rows("items.csv", barcode).Count = 0
    End Function

    Public Function Data(ByVal barcode As String) As DataSet
        Dim ds As New DataSet("LibraryQualification")
        Dim patron As DataTable = ds.Tables.Add("Patron")
        patron.Columns.Add("Barcode")
        patron.Columns.Add("Name")
        patron.Columns.Add("Qualified", GetType(Boolean))
        For Each f As String() In Rows("patrons.csv", barcode)
            patron.Rows.Add(f(0), f(1), Qualified(barcode))
        Next
        Dim items As DataTable = ds.Tables.Add("Items")
        items.Columns.Add("Barcode")
        items.Columns.Add("Kind")
        items.Columns.Add("Title")
        items.Columns.Add("Amount", GetType(Decimal))
        For Each f As String() In Rows("items.csv", barcode)
            items.Rows.Add(f(0), f(1), f(2), Decimal.Parse(f(3), Globalization.CultureInfo.InvariantCulture))
        Next
        Return ds
    End Function

    Private Sub Answer(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = mListener.EndGetContext(ar)
            mListener.BeginGetContext(AddressOf Answer, Nothing)
        Catch ex As Exception
            Return ' stopped
        End Try
        Dim request As New XmlDocument
        request.Load(ctx.Request.InputStream)
        Dim nsm As New XmlNamespaceManager(request.NameTable)
        nsm.AddNamespace("t", Ns)
        Dim op As XmlNode = request.SelectSingleNode("//t:CheckLibraryQualification | //t:GetLibraryQualificationData", nsm)
        Dim barcode As XmlNode = If(op Is Nothing, Nothing, op.SelectSingleNode("t:sPatronBarcode", nsm))
        Dim body As New StringWriter
        Using w As XmlWriter = XmlWriter.Create(body, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            w.WriteStartElement("soap", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
            w.WriteStartElement("soap", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            If op Is Nothing Then
                ctx.Response.StatusCode = 500
                w.WriteStartElement("soap", "Fault", "http://schemas.xmlsoap.org/soap/envelope/")
                w.WriteElementString("faultcode", "soap:Client")
                w.WriteElementString("faultstring", "Unknown operation")
                w.WriteEndElement()
            Else
                Dim code As String = If(barcode Is Nothing, "", barcode.InnerText)
                w.WriteStartElement(op.LocalName & "Response", Ns)
                If op.LocalName = "CheckLibraryQualification" Then
                    w.WriteElementString("CheckLibraryQualificationResult", Ns, If(Qualified(code), "true", "false"))
                Else
                    Dim xs As New XmlSerializer(GetType(DataSet), New XmlRootAttribute("GetLibraryQualificationDataResult") With {.Namespace = Ns})
                    xs.Serialize(w, Data(code))
                End If
                w.WriteEndElement()
            End If
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body.ToString())
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Class
