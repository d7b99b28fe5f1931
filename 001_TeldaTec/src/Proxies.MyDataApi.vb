Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Singletons
Imports TeldaTec.MyDataApi

' Framework calls that only the myDATA requests and MyDataClient make through small proxies, one
' Shared member each.

#Region "Values"
Friend NotInheritable Class ObjectHolder
    Friend Shared ReadOnly Value As Object = DBNull.Value
End Class
Friend NotInheritable Class StreamHolder
    Friend Shared ReadOnly Stream As Stream = Nothing
End Class
Friend NotInheritable Class AssemblyHolder
    Friend Shared ReadOnly Assembly As Assembly = Nothing
End Class
Friend NotInheritable Class DoubleDictionaryHolder
    Friend Shared ReadOnly DoubleMap As Dictionary(Of String, Double) = Nothing
End Class
Friend NotInheritable Class Marker001
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(message As String) As Exception
        Return New Exception(message)
    End Function
End Class
Friend NotInheritable Class Marker16
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(message As String) As Exception
        Return New Exception(message)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0763
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(format As String, arg As Object) As String
        Return String.Format(format, arg)
    End Function
End Class
#End Region

#Region "Tables and lists"
Friend NotInheritable Class SingletonHolder140
    Friend Shared Function Run(row As DataRow, column As Integer) As Object
        Return row(column)
    End Function
End Class
Friend NotInheritable Class Marker105
    Friend Shared Sub Run(rows As DataRowCollection, index As Integer)
        rows.RemoveAt(index)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0412
    Friend Shared Function Invoke() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)
    End Function
End Class
Friend NotInheritable Class Marker08
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As List(Of SendInvoices.invoiceLine)
        Return New List(Of SendInvoices.invoiceLine)
    End Function
End Class
Friend NotInheritable Class SingletonHolder08
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As List(Of MyDataClient.ExtraProperty)
        Return New List(Of MyDataClient.ExtraProperty)
    End Function
End Class
Friend NotInheritable Class SingletonHolder1242
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T))
        list.Clear()
    End Sub
End Class
Friend NotInheritable Class Marker086
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T))
        list.Clear()
    End Sub
End Class
Friend NotInheritable Class SingletonHolder22
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T)) As Integer
        Return list.Count
    End Function
End Class
Friend NotInheritable Class SingletonHolder0732
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T)) As Integer
        Return list.Count
    End Function
End Class
Friend NotInheritable Class Marker085
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T), index As Integer) As T
        Return list(index)
    End Function
End Class
Friend NotInheritable Class Marker034
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T), index As Integer) As T
        Return list(index)
    End Function
End Class
Friend NotInheritable Class Marker03
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T), index As Integer, value As T)
        list(index) = value
    End Sub
End Class
Friend NotInheritable Class Marker139
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(Of T)(list As List(Of T), value As T)
        list.Add(value)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder027
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As Dictionary(Of String, Double)
        Return New Dictionary(Of String, Double)
    End Function
End Class
Friend NotInheritable Class SingletonHolder008
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(dict As Dictionary(Of String, Double))
        dict.Clear()
    End Sub
End Class
Friend NotInheritable Class SingletonHolder1003
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(dict As Dictionary(Of String, Double), key As String, value As Double)
        dict(key) = value
    End Sub
End Class
#End Region

#Region "XML and JSON"
Friend NotInheritable Class SingletonHolder0053
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(doc As XmlDocument, xml As String)
        doc.LoadXml(xml)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder1383
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(node As XmlNode) As XmlNodeType
        Return node.NodeType
    End Function
End Class
Friend NotInheritable Class SingletonHolder1373
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(node As XmlNode) As XmlNode
        Return node.ParentNode
    End Function
End Class
Friend NotInheritable Class SingletonHolder0623
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(parent As XmlNode, child As XmlNode)
        parent.RemoveChild(child)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0932
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(node As XmlNode) As XmlNodeList
        Return node.ChildNodes
    End Function
End Class
Friend NotInheritable Class SingletonHolder0243
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(nodes As XmlNodeList) As Integer
        Return nodes.Count
    End Function
End Class
Friend NotInheritable Class SingletonHolder079
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(nodes As XmlNodeList, index As Integer) As XmlNode
        Return nodes(index)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0542
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As StringWriter
        Return New StringWriter
    End Function
End Class
Friend NotInheritable Class Marker050
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(writer As TextWriter) As XmlTextWriter
        Return New XmlTextWriter(writer)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0253
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(writer As XmlTextWriter, formatting As Integer)
        writer.Formatting = CType(formatting, Formatting)
    End Sub
End Class
Friend NotInheritable Class Marker116
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(node As XmlNode, writer As XmlWriter)
        node.WriteTo(writer)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0373
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(writer As XmlWriter)
        writer.Close()
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0972
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(writer As StringWriter) As String
        Return writer.ToString()
    End Function
End Class
Friend NotInheritable Class Marker055
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(text As String) As XDocument
        Return XDocument.Parse(text)
    End Function
End Class
Friend NotInheritable Class SingletonHolder29
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(doc As XDocument) As XmlReader
        Return doc.CreateReader()
    End Function
End Class
Friend NotInheritable Class Marker073
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(doc As XmlDocument, reader As XmlReader)
        doc.Load(reader)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder1273
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(json As String) As JObject
        Return JObject.Parse(json)
    End Function
End Class
Friend NotInheritable Class SingletonHolder104
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(json As JObject) As String
        Return json.ToString()
    End Function
End Class
#End Region

#Region "Assemblies and reflection"
Friend NotInheritable Class SingletonHolder0032
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As Dictionary(Of String, Assembly)
        Return New Dictionary(Of String, Assembly)
    End Function
End Class
Friend NotInheritable Class Marker106
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(dict As Dictionary(Of String, Assembly), key As String) As Boolean
        Return dict.ContainsKey(key)
    End Function
End Class
Friend NotInheritable Class SingletonHolder070
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(dict As Dictionary(Of String, Assembly), key As String) As Assembly
        Return dict(key)
    End Function
End Class
Friend NotInheritable Class SingletonHolder18
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(dict As Dictionary(Of String, Assembly), key As String, value As Assembly)
        dict.Add(key, value)
    End Sub
End Class
Friend NotInheritable Class SingletonHolder0482
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As Assembly
        Return Assembly.GetExecutingAssembly()
    End Function
End Class
Friend NotInheritable Class SingletonHolder0012
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(asm As Assembly) As String()
        Return asm.GetManifestResourceNames()
    End Function
End Class
Friend NotInheritable Class SingletonHolder0402
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(asm As Assembly, name As String) As Stream
        Return asm.GetManifestResourceStream(name)
    End Function
End Class
Friend NotInheritable Class Marker138
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(stream As Stream) As Long
        Return stream.Length
    End Function
End Class
Friend NotInheritable Class ByteArrayFactory
    Friend Shared Function Create(length As Integer) As Byte()
        Return New Byte(length - 1) {}
    End Function
End Class
Friend NotInheritable Class ByteArrayLength
    Friend Shared Function GetLength(values As Byte()) As Integer
        Return values.Length
    End Function
End Class
Friend NotInheritable Class SingletonHolder127
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(stream As Stream, buffer As Byte(), offset As Integer, count As Integer) As Integer
        Return stream.Read(buffer, offset, count)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0262
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(raw As Byte()) As Assembly
        Return Assembly.Load(raw)
    End Function
End Class
Friend NotInheritable Class SingletonHolder142
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As AppDomain
        Return AppDomain.CurrentDomain
    End Function
End Class
Friend NotInheritable Class SingletonHolder0463
    Friend Shared Sub ca779b55ef7b776f802b77e4d7c7843e7(domain As AppDomain, handler As ResolveEventHandler)
        AddHandler domain.AssemblyResolve, handler
    End Sub
End Class
Friend NotInheritable Class SingletonHolder058
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(args As ResolveEventArgs) As String
        Return args.Name
    End Function
End Class
Friend NotInheritable Class Marker125
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(fullName As String) As AssemblyName
        Return New AssemblyName(fullName)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0392
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(name As AssemblyName) As String
        Return name.Name
    End Function
End Class
Friend NotInheritable Class SingletonHolder019
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(method As MethodInfo) As String
        Return method.Name
    End Function
End Class
Friend NotInheritable Class Marker132
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(method As MethodInfo) As ParameterInfo()
        Return method.GetParameters()
    End Function
End Class
Friend NotInheritable Class ParameterInfoArrayLength
    Friend Shared Function GetLength(values As ParameterInfo()) As Integer
        Return values.Length
    End Function
End Class
Friend NotInheritable Class SingletonHolder1182
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171() As MyDataClient.MethodFilter
        Return New MyDataClient.MethodFilter
    End Function
End Class
#End Region

#Region "Invoices"
Friend NotInheritable Class SingletonHolder0472
    Friend Shared Function cd437bd323a6c8bb187c62dc9158bd171(aadeUserId As String, subscriptionKey As String, user As String, key As String, testEnv As Boolean, greekErrors As Boolean) As SendInvoices
        Return New SendInvoices(aadeUserId, subscriptionKey, user, key, testEnv, greekErrors)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0832
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(sender As SendInvoices, invoice As SendInvoices.invoice, withDeclaration As Boolean, compact As Boolean) As String
        Return sender.PrepareInvoiceAsXml(invoice, withDeclaration, compact)
    End Function
End Class
Friend NotInheritable Class SingletonHolder0312
    Friend Shared Function ca779b55ef7b776f802b77e4d7c7843e7(sender As SendInvoices) As String
        Return sender.GetInvoiceAsBase64()
    End Function
End Class
#End Region
