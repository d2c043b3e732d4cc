Option Explicit On

Imports System
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports SDOIASLib

Module Module1

    ''' <summary>
    ''' The SDO objects are COM objects, so Main runs in a single-threaded apartment to call them.
    ''' </summary>
    <STAThread()> _
    Sub Main()
        ' Add a Radius client quickly from command line.
        '
        ' Usage:
        '   addradiusclient -name:FriendlyName -address:ClientIPAddress -secret:strClientSecret

        On Error Resume Next

        Dim args() As String = System.Environment.GetCommandLineArgs()
        Dim ClientsSDC As ISdoCollection
        Dim NewClientSDO As ISdo
        Dim RADIUSService As ISdo
        Dim RADIUSServiceControl As ISdoServiceControl
        Dim RootNode As ISdo
        Dim optionName As String
        Dim clientIP As String
        Dim clientName As String
        Dim siteSecret As String


        Dim i As Int32

        ' Index 0 of GetCommandLineArgs is the program path, so the three options are read from
        ' indexes 1 to 3, in any order.
        For i = 1 To 3
            ' The option name is the text before the first colon, lowercased. For "-NAME:Srv1"
            ' InStr gives 6 and Substring(0, 5) gives "-name".
            optionName = LCase(args(i).Substring(0, InStr(args(i), ":") - 1))
            Select Case optionName
                Case "-name", "/name"
                    ' InStr is 1-based, so passing it as the 0-based start skips the colon.
                    ' Substring(6) gives "Srv1", and any later colons stay in the value.
                    clientName = args(i).Substring(InStr(args(i), ":"))
                Case "-address", "/address"
                    clientIP = args(i).Substring(InStr(args(i), ":"))
                Case "-secret", "/secret"
                    siteSecret = args(i).Substring(InStr(args(i), ":"))
                Case Else
                    Usage()
                    Exit Sub
            End Select
        Next i

        ' General error checking. Make sure that the strings are within correct length. Client names
        ' and client addresses are unique and can never be duplicated.

        If Len(clientName) > 256 Or Len(clientName) = 0 Then
            ' Each value must be 1 to 256 characters. An option that was left out or repeated
            ' leaves its variable empty and is stopped here.
            Console.WriteLine("Client Name too long or missing")
            Usage()
            Exit Sub
        End If

        If Len(clientIP) > 256 Or Len(clientIP) = 0 Then
            Console.WriteLine("Client Address too long or missing")
            Usage()
            Exit Sub
        End If

        'Then the shared secret.

        If Len(siteSecret) > 256 Or Len(siteSecret) = 0 Then
            Console.WriteLine("Client Secret too long or missing")
            Usage()
            Exit Sub
        End If

        ' Attach to the RADIUS root node
        Dim iasMachineSDO As SDOIASLib.SdoMachine
        iasMachineSDO = New SDOIASLib.SdoMachine
        iasMachineSDO.Attach(Nothing)
        RootNode = iasMachineSDO.GetServiceSDO(IASDATASTORE.DATA_STORE_LOCAL, "IAS")
        ' The same service is requested again as ISdoServiceControl so that ResetService can be
        ' called on it.
        RADIUSServiceControl = iasMachineSDO.GetServiceSDO(IASDATASTORE.DATA_STORE_LOCAL, "IAS")

        ' Get the RADIUS server object from the root node
        ClientsSDC = RootNode.GetProperty(1027)

        RADIUSService = ClientsSDC.Item("Microsoft Radius Protocol")

        ' Get the list of connected client Windows Servers under Radius
        ClientsSDC = RADIUSService.GetProperty(1029)

        ' Nothing has been added yet, so leaving here changes nothing. A failed attach or lookup above
        ' only set Err, and would send the name check below into its body, so it stops here.
        If Err.Number Then
            Console.WriteLine("Error adding client {0}: Error # {1} {2}", clientName, Err.Number, Err.Description)
            Exit Sub
        End If
        If ClientsSDC.IsNameUnique(clientName) = False Then
            Console.WriteLine("Client {0} already exists", clientName)
            Exit Sub
        End If

        ' Set the clients Requests radius for authentication
        ClientsSDC.Add(clientName, NewClientSDO)
        NewClientSDO.PutProperty(1028, clientIP)
        NewClientSDO.PutProperty(1026, siteSecret)
        NewClientSDO.PutProperty(1027, 0)
        NewClientSDO.PutProperty(1024, True)
        ' Under On Error Resume Next every failing call above only sets Err, so the check below
        ' stops before the service is reset.
        NewClientSDO.Apply()
        ' Error check
        If Err.Number Then
            Console.WriteLine("Error adding client {0}: Error # {1} {2}", clientName, Err.Number, Err.Description)
            Exit Sub
        End If

        ' Refresh to display new client now present in NPS / IAS when re-viewing
        RADIUSServiceControl.ResetService()

        Console.WriteLine("Client {0} added successfully", clientName)

    End Sub

    Sub Usage()
        Console.WriteLine("AddRADIUSClient   Usage:")
        Console.WriteLine("  addradiusclient -name:FriendlyName -address:ClientIPAddress -secret:strClientSecret")
        Console.WriteLine("")
    End Sub
End Module
