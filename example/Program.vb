''' <summary>
''' Starts the API with the activation key given on the command line, prints the result and
''' disconnects.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim Api As New TORVILIO.API()
        Dim Res As TORVILIO.API.CallReturn = Api.Initialize(If(args.Length > 0, args(0), ""))
        Console.WriteLine("Initialize: " & Res.ToString & " " & Api.LastErrorText)
        Api.DisconnectTORVILIO()
    End Sub

End Module
