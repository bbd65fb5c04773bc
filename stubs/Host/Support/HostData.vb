' Stand-in support for the host's services (the shell and its other modules, which are not part
' of this module): reads their records from the plain XML files in the data folder.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Namespace Host

    ''' <summary>
    ''' The data folder of the host stand-ins and a reader that turns its XML elements into
    ''' objects: each attribute or child element sets the property of the same name; a child
    ''' element of a list property holds one element per item.
    ''' </summary>
    Public Module HostData

        Private _folder As String

        ''' <summary>
        ''' The folder the data files are read from: EBT_HOST_DATA when set, else the data folder
        ''' beside this assembly.
        ''' </summary>
        Public Property Folder() As String
            Get
                If _folder Is Nothing Then
                    _folder = Environment.GetEnvironmentVariable("EBT_HOST_DATA")
                    If String.IsNullOrEmpty(_folder) Then
                        _folder = Path.Combine(Path.GetDirectoryName(GetType(HostData).Assembly.Location), "data")
                    End If
                End If
                Return _folder
            End Get
            Set(ByVal value As String)
                _folder = value
            End Set
        End Property

        ''' <summary>The full path of a data file.</summary>
        Public Function FilePath(ByVal fileName As String) As String
            Return Path.Combine(Folder, fileName)
        End Function

        ''' <summary>The root element of a data file.</summary>
        Public Function LoadFile(ByVal fileName As String) As XElement
            Return XElement.Load(FilePath(fileName))
        End Function

        ''' <summary>Every element of that name in a data file, read as T.</summary>
        Public Function Load(Of T)(ByVal fileName As String, ByVal elementName As String) As List(Of T)
            Return LoadFile(fileName).Descendants(elementName).Select(Function(e) CType(Read(GetType(T), e), T)).ToList()
        End Function

        ''' <summary>Reads one element as an object of the given type.</summary>
        Public Function Read(ByVal type As Type, ByVal element As XElement) As Object
            Dim instance As Object = Activator.CreateInstance(type)
            For Each attr As XAttribute In element.Attributes()
                SetValue(instance, attr.Name.LocalName, attr.Value, Nothing)
            Next
            For Each child As XElement In element.Elements()
                SetValue(instance, child.Name.LocalName, child.Value, child)
            Next
            Return instance
        End Function

        Private Sub SetValue(ByVal instance As Object, ByVal name As String, ByVal text As String, ByVal element As XElement)
            Dim prop As PropertyInfo = instance.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If prop Is Nothing Then Throw New InvalidDataException(instance.GetType().Name & " has no property " & name)
            Dim propertyType As Type = prop.PropertyType
            If element IsNot Nothing AndAlso propertyType IsNot GetType(String) AndAlso GetType(IList).IsAssignableFrom(propertyType) Then
                Dim itemType As Type = If(propertyType.IsArray, propertyType.GetElementType(), propertyType.GetGenericArguments().Last())
                Dim list As IList = CType(Activator.CreateInstance(propertyType), IList)
                For Each itemElement As XElement In element.Elements()
                    list.Add(If(itemElement.HasElements OrElse itemElement.HasAttributes, Read(itemType, itemElement), Convert(itemType, itemElement.Value)))
                Next
                prop.SetValue(instance, list, Nothing)
            ElseIf element IsNot Nothing AndAlso (element.HasElements OrElse element.HasAttributes) Then
                prop.SetValue(instance, Read(prop.PropertyType, element), Nothing)
            Else
                prop.SetValue(instance, Convert(prop.PropertyType, text), Nothing)
            End If
        End Sub

        ''' <summary>Converts the text of a value to the type of its property.</summary>
        Public Function Convert(ByVal type As Type, ByVal text As String) As Object
            Dim underlying As Type = Nullable.GetUnderlyingType(type)
            If underlying IsNot Nothing Then
                If String.IsNullOrWhiteSpace(text) Then Return Nothing
                type = underlying
            End If
            If type Is GetType(String) OrElse type Is GetType(Object) Then Return text
            If type Is GetType(Guid) Then Return Guid.Parse(text)
            If type Is GetType(DateTimeOffset) Then Return DateTimeOffset.Parse(text, Globalization.CultureInfo.InvariantCulture)
            If type Is GetType(Byte()) Then Return System.Convert.FromBase64String(text)
            If type.IsEnum Then Return [Enum].Parse(type, text, True)
            Return System.Convert.ChangeType(text, type, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
