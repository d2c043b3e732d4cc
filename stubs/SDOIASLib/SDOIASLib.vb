' Stand-in for SDOIASLib, the IAS/NPS server's COM library of configuration objects (SDOs).
' It keeps the RADIUS clients in a plain XML datastore file: the file that SDOIAS_STORE names,
' else ias.xml in the program's own folder.

Public Enum IASDATASTORE
    DATA_STORE_LOCAL
End Enum

Public Interface ISdo
    Function GetProperty(id As Integer) As Object
    Sub PutProperty(id As Integer, value As Object)
    Sub Apply()
End Interface

Public Interface ISdoCollection
    Function Item(name As String) As Object
    Function IsNameUnique(name As String) As Boolean
    Sub Add(name As String, ByRef item As Object)
End Interface

Public Interface ISdoServiceControl
    Sub ResetService()
End Interface

Public Class SdoMachine
    ' The store is this machine's, which is what Nothing asks for.
    Public Sub Attach(computerName As String)
    End Sub

    Public Function GetServiceSDO(dataStore As IASDATASTORE, serviceName As String) As Object
        Dim clients As New SdoCollection With {
            .Path = If(Environment.GetEnvironmentVariable("SDOIAS_STORE"), Path.Combine(AppContext.BaseDirectory, "ias.xml"))}
        clients.Store = If(File.Exists(clients.Path), XDocument.Load(clients.Path), New XDocument(New XElement("clients")))
        For Each element In clients.Store.Root.Elements("client")
            Dim client As New Sdo()
            For Each prop In element.Elements("property")
                client.Properties(CInt(prop.Attribute("id").Value)) = prop.Value
            Next
            clients.Items(element.Attribute("name").Value) = client
        Next
        Dim radius As New Sdo()
        radius.Properties(1029) = clients
        Dim protocols As New SdoCollection()
        protocols.Items("Microsoft Radius Protocol") = radius
        Dim service As New Sdo()
        service.Properties(1027) = protocols
        Return service
    End Function
End Class

Friend Class Sdo
    Implements ISdo, ISdoServiceControl

    Friend ReadOnly Properties As New Dictionary(Of Integer, Object)
    Friend Saving As Action

    Public Function GetProperty(id As Integer) As Object Implements ISdo.GetProperty
        Return Properties(id)
    End Function

    Public Sub PutProperty(id As Integer, value As Object) Implements ISdo.PutProperty
        Properties(id) = value
    End Sub

    Public Sub Apply() Implements ISdo.Apply
        If Saving IsNot Nothing Then Saving()
    End Sub

    Public Sub ResetService() Implements ISdoServiceControl.ResetService
        ' The stand-in runs no service, so there is nothing to restart: each run reads the store anew.
    End Sub
End Class

Friend Class SdoCollection
    Implements ISdoCollection

    Friend ReadOnly Items As New Dictionary(Of String, Object)
    Friend Store As XDocument
    Friend Path As String

    Public Function Item(name As String) As Object Implements ISdoCollection.Item
        Return Items(name)
    End Function

    Public Function IsNameUnique(name As String) As Boolean Implements ISdoCollection.IsNameUnique
        Return Not Items.ContainsKey(name)
    End Function

    ' The new client's Apply writes the store with it and its properties added.
    Public Sub Add(name As String, ByRef item As Object) Implements ISdoCollection.Add
        Dim client As New Sdo()
        client.Saving = Sub()
                            Store.Root.Add(New XElement("client", New XAttribute("name", name),
                                From p In client.Properties Select New XElement("property", New XAttribute("id", p.Key), p.Value)))
                            Store.Save(Path)
                        End Sub
        Items(name) = client
        item = client
    End Sub
End Class
