Imports System.Security.Cryptography
Imports JalteVex
Imports JalteVex.EasyIntegration

''' <summary>
''' JalteVex example: makes a TLLInterface from an init chunk whose activation server is the URL given
''' (the activation server stand-in by default), prints what the licence check says and shows the
''' registration dialog, which tries activation by hardware ID at once; a serial number entered there
''' is sent to the server too. The chunk's public key is made here and its private half thrown away,
''' so no licence can verify.
''' </summary>
Module Program

    Sub Main(args As String())
        Dim url As String = If(args.Length > 0, args(0), "http://127.0.0.1:8095/")
        Dim chunk As New TLLInitChunk With {
            .PublicKey = New RSACryptoServiceProvider(2048).ToXmlString(False),
            .RegistryKey = "\Software\JalteVexExample",
            .RegistryValueName = "License",
            .ProductID = "JALTEVEX-EXAMPLE",
            .APIURL = url}
        Dim tlli As New TLLInterface(chunk)
        Console.WriteLine("Licence check: " & tlli.LastVerificationResult)
        Console.WriteLine("Hardware ID: " & tlli.GetActualHardwareID())
        Application.EnableVisualStyles()
        Dim result As DialogResult = tlli.ShowRegistrationForm(Nothing, "JalteVex example: register")
        Console.WriteLine("Dialog closed: " & result.ToString())
    End Sub

End Module
