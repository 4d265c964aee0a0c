' STAND-IN for the quote web service, which can't be had here. A console program that answers
' the SOAP call ReturnValue(key, code, param) on localhost, from quotes.txt beside it.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Public Module QuoteService

    ''' <summary>
    ''' Serves http://localhost:port/ until the process ends; the port is the first argument.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://localhost:" & args(0) & "/")
        Listener.Start()
        Console.WriteLine("QuoteService listening on http://localhost:" & args(0) & "/")
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Try
                Answer(Context)
            Catch ex As Exception
                Console.Error.WriteLine("QuoteService: " & ex.Message)
                Context.Response.StatusCode = 500
                Context.Response.Close()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads the call from the request's envelope and answers in the same SOAP version.
    ''' </summary>
    Private Sub Answer(ByVal Context As HttpListenerContext)
        Dim Request As New XmlDocument
        Request.Load(Context.Request.InputStream)
        Dim CallNode As XmlNode = Request.SelectSingleNode("//*[local-name()='ReturnValue']")
        Dim Key As String = CallNode.SelectSingleNode("*[local-name()='key']")?.InnerText
        Dim Code As String = CallNode.SelectSingleNode("*[local-name()='code']")?.InnerText
        Dim Param As String = CallNode.SelectSingleNode("*[local-name()='param']")?.InnerText
        Console.WriteLine("ReturnValue key=" & Key & " code=" & Code & " param=" & Param)

        Dim SoapNamespace As String = Request.DocumentElement.NamespaceURI
        Dim Reply As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope xmlns:soap=""" & SoapNamespace & """><soap:Body>" &
            "<ReturnValueResponse xmlns=""http://tempuri.org/""><ReturnValueResult>" &
            System.Security.SecurityElement.Escape(ReturnValue(Code)) &
            "</ReturnValueResult></ReturnValueResponse></soap:Body></soap:Envelope>"
        Dim Bytes() As Byte = Encoding.UTF8.GetBytes(Reply)
        Context.Response.ContentType = If(SoapNamespace = "http://www.w3.org/2003/05/soap-envelope", "application/soap+xml", "text/xml") & "; charset=utf-8"
        Context.Response.ContentLength64 = Bytes.Length
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Context.Response.Close()
    End Sub

    ''' <summary>
    ''' The records of the list for a code, joined by "|", fields by ";":
    ''' Symbol;Prev;Open;High;Low;Close;Chg;%Chg;date;Name[;Ref;Holiday]. Chg and %Chg are worked
    ''' out from Prev and Close. A code with no list gives "".
    ''' </summary>
    Public Function ReturnValue(ByVal Code As String) As String
        Dim Records As New List(Of String)
        For Each Line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "quotes.txt"))
            ' code;Symbol;Prev;Open;High;Low;Close;date;Name[;Ref;Holiday]
            Dim Fields() As String = Line.Split(";"c)
            If Fields(0) <> Code OrElse Fields.Length < 9 Then Continue For
            Dim Prev As Double = Double.Parse(Fields(2), CultureInfo.InvariantCulture)
            Dim Chg As Double = Math.Round(Double.Parse(Fields(6), CultureInfo.InvariantCulture) - Prev, 4)
            Dim PChg As Double = If(Prev = 0, 0, Math.Round(Chg / Prev * 100, 4))
            Records.Add(String.Join(";", Fields, 1, 6) & ";" & Chg.ToString(CultureInfo.InvariantCulture) & ";" &
                        PChg.ToString(CultureInfo.InvariantCulture) & ";" & String.Join(";", Fields, 7, Fields.Length - 7))
        Next
        Return String.Join("|", Records)
    End Function

End Module
