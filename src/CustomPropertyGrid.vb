Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' PropertyGrid that shows a list of loose, typed values as properties, each with its category
''' and description. Required values carry a " *" after their name and "(Required)" in their
''' description. Every value the user sets raises CustomPropertyChanged. The other screens use it
''' as a plain PropertyGrid through SelectedObject, for the layout fix below.
''' </summary>
Public Class CustomPropertyGrid
    Inherits PropertyGrid

    Public Class CustomProperty
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As Type
        Public ReadOnly Property Required As Boolean
        Public ReadOnly Property Category As String
        Public ReadOnly Property Description As String
        ''' <summary>
        ''' Nothing means the value is not set.
        ''' </summary>
        Public Property Value As Object

        Public Sub New(ByVal strName As String, ByVal tType As Type, ByVal blnRequired As Boolean, ByVal strCategory As String, ByVal strDescription As String, ByVal objValue As Object)
            Name = strName
            Type = tType
            Required = blnRequired
            Category = strCategory
            Description = strDescription
            Value = objValue
        End Sub
    End Class

    Public Class CustomPropertyChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property [Property] As CustomProperty

        Public Sub New(ByVal cpProperty As CustomProperty)
            [Property] = cpProperty
        End Sub
    End Class

    Public Event CustomPropertyChanged As EventHandler(Of CustomPropertyChangedEventArgs)

    ''' <summary>
    ''' Mono lays out the grid's inner view at its unscaled width when the form is scaled, which
    ''' hides the value column's right part and its editor buttons; a resize lays it out again.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Width += 1
        Width -= 1
    End Sub

    Public Sub SetCustomProperties(ByVal lstProperties As List(Of CustomProperty))
        SelectedObject = New CustomPropertyBag(Me, lstProperties)
    End Sub

    Private Sub OnCustomPropertyChanged(ByVal cpProperty As CustomProperty)
        RaiseEvent CustomPropertyChanged(Me, New CustomPropertyChangedEventArgs(cpProperty))
    End Sub

    ''' <summary>
    ''' The object the grid shows: its properties are the custom properties, nothing else.
    ''' </summary>
    Private Class CustomPropertyBag
        Implements ICustomTypeDescriptor

        Private ReadOnly m_pdcProperties As PropertyDescriptorCollection

        Public Sub New(ByVal cpgOwner As CustomPropertyGrid, ByVal lstProperties As List(Of CustomProperty))
            m_pdcProperties = New PropertyDescriptorCollection((From cp In lstProperties Select New CustomPropertyDescriptor(cpgOwner, cp)).ToArray())
        End Sub

        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return m_pdcProperties
        End Function

        Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return m_pdcProperties
        End Function

        Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

        Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return AttributeCollection.Empty
        End Function

        Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return Nothing
        End Function

        Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return Nothing
        End Function

        Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return New TypeConverter
        End Function

        Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return Nothing
        End Function

        Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return Nothing
        End Function

        Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return Nothing
        End Function

        Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function

        Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function
    End Class

    Private Class CustomPropertyDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly m_cpgOwner As CustomPropertyGrid
        Private ReadOnly m_cpProperty As CustomProperty

        Public Sub New(ByVal cpgOwner As CustomPropertyGrid, ByVal cpProperty As CustomProperty)
            MyBase.New(cpProperty.Name, New Attribute() {
                New CategoryAttribute(cpProperty.Category),
                New DescriptionAttribute(If(cpProperty.Required, "(Required) ", String.Empty) & cpProperty.Description),
                New DisplayNameAttribute(cpProperty.Name & If(cpProperty.Required, " *", String.Empty))})
            m_cpgOwner = cpgOwner
            m_cpProperty = cpProperty
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(CustomPropertyBag)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return m_cpProperty.Type
            End Get
        End Property

        ''' <summary>
        ''' A list is edited as its parameter text, so every item type works the same way.
        ''' </summary>
        Public Overrides ReadOnly Property Converter As TypeConverter
            Get
                If IsList(m_cpProperty.Type) Then Return New ListTextConverter(m_cpProperty.Type)
                Return MyBase.Converter
            End Get
        End Property

        ''' <summary>
        ''' No collection editor for a list: it changes the list in place without setting the
        ''' value, so the change would not be reported.
        ''' </summary>
        Public Overrides Function GetEditor(ByVal editorBaseType As Type) As Object
            If IsList(m_cpProperty.Type) Then Return Nothing
            Return MyBase.GetEditor(editorBaseType)
        End Function

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return m_cpProperty.Value
        End Function

        ''' <summary>
        ''' An empty string counts as no value, so clearing a text removes the parameter.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            If TypeOf value Is String AndAlso CStr(value).Length = 0 Then value = Nothing
            m_cpProperty.Value = value
            m_cpgOwner.OnCustomPropertyChanged(m_cpProperty)
        End Sub

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return m_cpProperty.Value IsNot Nothing
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
            SetValue(component, Nothing)
        End Sub

        ''' <summary>
        ''' Set values show in bold.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return m_cpProperty.Value IsNot Nothing
        End Function
    End Class

    Private Class ListTextConverter
        Inherits TypeConverter

        Private ReadOnly m_tListType As Type

        Public Sub New(ByVal tListType As Type)
            m_tListType = tListType
        End Sub

        Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then Return ParseValue(m_tListType, CStr(value), Nothing)
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            If destinationType Is GetType(String) Then Return If(SerializeValue(m_tListType, value), String.Empty)
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Class
