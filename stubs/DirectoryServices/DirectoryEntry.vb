' Stand-in for IIS's metabase as System.DirectoryServices reaches it (IIS://localhost/W3SVC/...),
' which Mono's DirectoryEntry refuses. The metabase is the XML file %windir%\system32\inetsrv\MetaBase.xml:
' each element is an entry, its element name the entry's schema class, its Name attribute the
' entry's name and its other attributes the entry's properties. The document element is the
' machine, named localhost, e.g.
'   <IIsComputer Name="localhost"><IIsWebService Name="W3SVC">
'     <IIsWebServer Name="1" ServerComment="Default Web Site"><IIsWebVirtualDir Name="Root" Path="..." />
Imports System.Collections
Imports System.Xml

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        ' A component, as the framework's is; it holds no handle for Dispose to release.
        Inherits ComponentModel.Component

        Private ReadOnly file As String
        Friend ReadOnly Element As XmlElement

        ''' <summary>
        ''' Opens the entry at an IIS:// path, such as IIS://localhost/W3SVC.
        ''' </summary>
        Public Sub New(ByVal path As String)
            file = IO.Path.Combine(Environment.GetEnvironmentVariable("windir"), "system32", "inetsrv", "MetaBase.xml")
            Dim document As New XmlDocument()
            document.Load(file)
            Element = document.DocumentElement
            Dim names() As String = path.Substring("IIS://".Length).Split("/"c)
            If Element.GetAttribute("Name") <> names(0) Then Throw New ArgumentException("No metabase entry at " & path)
            For i As Integer = 1 To names.Length - 1
                Element = Children.Find(names(i), Nothing).Element
            Next
        End Sub

        Friend Sub New(ByVal file As String, ByVal element As XmlElement)
            Me.file = file
            Me.Element = element
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Element.GetAttribute("Name")
            End Get
        End Property

        Public ReadOnly Property SchemaClassName() As String
            Get
                Return Element.Name
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                Return New PropertyCollection(Element)
            End Get
        End Property

        ''' <summary>
        ''' Writes the entry, and the entries added under it, back to the metabase.
        ''' </summary>
        Public Sub CommitChanges()
            Element.OwnerDocument.Save(file)
        End Sub

        ''' <summary>
        ''' Only AppCreate(inProcess): makes the entry an application at once, as IIS does.
        ''' </summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args() As Object) As Object
            If methodName <> "AppCreate" Then Throw New NotSupportedException(methodName)
            Dim location As String = ""
            Dim entry As XmlNode = Element
            While entry IsNot Element.OwnerDocument.DocumentElement
                location = "/" & CType(entry, XmlElement).GetAttribute("Name") & location
                entry = entry.ParentNode
            End While
            Element.SetAttribute("AppRoot", "/LM" & location)
            Element.SetAttribute("AppIsolated", If(CBool(args(0)), "0", "1"))
            CommitChanges()
            Return Nothing
        End Function

        Friend Function Open(ByVal child As XmlElement) As DirectoryEntry
            Return New DirectoryEntry(file, child)
        End Function

    End Class

    ''' <summary>
    ''' The entries right under an entry.
    ''' </summary>
    Public Class DirectoryEntries
        Implements IEnumerable

        Private ReadOnly parent As DirectoryEntry

        Friend Sub New(ByVal parent As DirectoryEntry)
            Me.parent = parent
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim entries As New ArrayList()
            For Each child As XmlNode In parent.Element.ChildNodes
                If TypeOf child Is XmlElement Then entries.Add(parent.Open(CType(child, XmlElement)))
            Next
            Return entries.GetEnumerator()
        End Function

        ''' <summary>
        ''' The entry of that name and, unless Nothing, that schema class; throws where there is none.
        ''' </summary>
        Public Function Find(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            For Each entry As DirectoryEntry In Me
                If String.Equals(entry.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso _
                    (schemaClassName Is Nothing OrElse entry.SchemaClassName = schemaClassName) Then Return entry
            Next
            Throw New InvalidOperationException("No metabase entry " & name & " under " & parent.Name)
        End Function

        ''' <summary>
        ''' A new entry, written to the metabase by its CommitChanges.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Dim child As XmlElement = parent.Element.OwnerDocument.CreateElement(schemaClassName)
            child.SetAttribute("Name", name)
            parent.Element.AppendChild(child)
            Return parent.Open(child)
        End Function

    End Class

    ''' <summary>
    ''' An entry's properties: its attributes other than Name.
    ''' </summary>
    Public Class PropertyCollection

        Private ReadOnly element As XmlElement

        Friend Sub New(ByVal element As XmlElement)
            Me.element = element
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                Return New PropertyValueCollection(element, propertyName)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One property's value, as Value or as item 0; Nothing where it is not set.
    ''' </summary>
    Public Class PropertyValueCollection

        Private ReadOnly element As XmlElement
        Private ReadOnly propertyName As String

        Friend Sub New(ByVal element As XmlElement, ByVal propertyName As String)
            Me.element = element
            Me.propertyName = propertyName
        End Sub

        Public Property Value() As Object
            Get
                If element.HasAttribute(propertyName) Then Return element.GetAttribute(propertyName)
                Return Nothing
            End Get
            Set(ByVal value As Object)
                element.SetAttribute(propertyName, CStr(value))
            End Set
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return Value
            End Get
            Set(ByVal value As Object)
                Me.Value = value
            End Set
        End Property

    End Class

End Namespace
