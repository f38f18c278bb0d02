' The example: does the host's part of the ASP.NET application, a request whose in-process session
' holds the settings, and runs one job of clsUtilities.
'   mono Example.exe KEY=VALUE... body <layout-file> <email|print> <tax> <total>
'   mono Example.exe KEY=VALUE... tax <amount> <tax-code> <tax-category>
Public Module Example

    Function Main(args As String()) As Integer
        Dim settings = args.TakeWhile(Function(a) a.Contains("=")).ToArray()
        Dim command = args.Skip(settings.Length).ToArray()
        StartRequest(settings)
        If command.Length = 5 AndAlso command(0) = "body" Then
            ' A browser sends a layout's lines with CRLF, as the module expects.
            Dim layout = File.ReadAllText(command(1)).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            Console.WriteLine(BuildEmailBody(layout, command(2) = "email", Number(command(3)), Number(command(4))))
            If command(2) = "email" AndAlso HttpContext.Current.Session("Base64SigImage") IsNot Nothing Then
                Console.WriteLine("Base64SigImage: " & HttpContext.Current.Session("Base64SigImage"))
            End If
        ElseIf command.Length = 4 AndAlso command(0) = "tax" Then
            Dim entries = CalcTaxAmts(Number(command(1)), command(2), command(3))
            If entries Is Nothing Then
                Console.WriteLine("CalcTaxAmts returned Nothing")
            Else
                For i = 0 To UBound(entries, 2)
                    Console.WriteLine(String.Join(vbTab, entries(0, i), entries(1, i), entries(2, i), entries(3, i)))
                Next
            End If
        Else
            Console.Error.WriteLine("usage: Example.exe KEY=VALUE... body <layout-file> <email|print> <tax> <total>")
            Console.Error.WriteLine("       Example.exe KEY=VALUE... tax <amount> <tax-code> <tax-category>")
            Return 2
        End If
        Return 0
    End Function

    ' Makes the current request, with a new in-process session holding each KEY=VALUE setting.
    Public Sub StartRequest(settings As IEnumerable(Of String))
        Dim context As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("example", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        For Each setting In settings
            Dim equals = setting.IndexOf("="c)
            context.Session(setting.Substring(0, equals)) = setting.Substring(equals + 1)
        Next
    End Sub

    Private Function Number(text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

End Module
