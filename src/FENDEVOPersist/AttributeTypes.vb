' Models typed key/value attributes, with one subclass per value type. Each subclass reports a
' type code and gives its value as text or as image bytes, which is the flat shape that
' GetAttributeTree reads back. GetAttributeTree goes the other way: from a type code, key, text
' and bytes it picks a subclass and parses the text into that subclass's value, returning Nothing
' when it cannot. Key is set only in constructors. Value is fixed after construction where its
' setter is private, but writable on the auto-property subclasses.
Imports GBasic
Imports GData

Namespace FENDEVOPersist
''' <summary>
''' A keyed, typed attribute of an order, an order line or a ticket. The Friend accessors give the
''' stored type, text and image bytes. Key can only be set by subclasses, which do so in their
''' constructors.
''' </summary>
Public MustInherit Class AbstractAttribute

  ''' <summary>
  ''' Starts empty and is replaced by the key passed to a subclass constructor; every constructor in
  ''' this file assigns it as its first step.
  ''' </summary>
  Private _key As String = String.Empty

  ''' <summary>
  ''' Each subclass here returns the same text as its own GetStringValue, including the empty text
  ''' of ImageAttribute and BinaryAttribute.
  ''' </summary>
  Public MustOverride Overloads Function ToString() As String

  ''' <summary>
  ''' Every implementation builds a new instance of the same subclass from the current key and
  ''' values; reference values such as byte arrays are handed over as they are.
  ''' </summary>
  Public MustOverride Function Clone() As AbstractAttribute
  ''' <summary>
  ''' Together with GetStringValue and GetImageValue this describes an attribute in stored form: a
  ''' type code, a text value and a byte array.
  ''' </summary>
  Friend MustOverride Function GetAttributeType() As GDeclaration.EAttributeType
  Friend MustOverride Function GetStringValue() As String
  ''' <summary>
  ''' Only ImageAttribute returns data here; every other subclass returns Nothing.
  ''' </summary>
  Friend MustOverride Function GetImageValue() As Byte()
  Public Property Key() As String
    Get
      Return _key
    End Get
    Protected Set(value As String)
      _key = value
    End Set
  End Property


  ''' <summary>
  ''' Text-based types are parsed with GMoreInfo.GetValue, where the overload is picked by the type
  ''' of the ByRef variable. When parsing reports failure, control leaves the Select and the
  ''' function returns Nothing, so callers must expect a missing result. imageValue is read only for
  ''' EImage, and stringValue is ignored there.
  ''' </summary>
  Friend Shared Function GetAttributeTree(type As GDeclaration.EAttributeType, key As String, stringValue As String, imageValue As Byte()) As AbstractAttribute

    Select Case type
      Case GDeclaration.EAttributeType.EString
        ' Text is kept unparsed, so any string, empty included, gives an attribute.
        Return New StringAttribute(key, stringValue)
      Case GDeclaration.EAttributeType.EBoolean
        Dim boolVal As Boolean
        ' On a False result there is no Return in this case, so execution continues after End
        ' Select to the final Return Nothing.
        If GData.GMoreInfo.GetValue(stringValue, boolVal) Then
          Return New BooleanAttribute(key, boolVal)
        End If
      Case GDeclaration.EAttributeType.EInt
        Dim intVal As Integer
        If GData.GMoreInfo.GetValue(stringValue, intVal) Then
          Return New IntAttribute(key, intVal)
        End If
      Case GDeclaration.EAttributeType.ELong
        Dim longVal As Long
        If GData.GMoreInfo.GetValue(stringValue, longVal) Then
          Return New LongAttribute(key, longVal)
        End If
      Case GDeclaration.EAttributeType.EULong
        Dim uLongVal As ULong
        If GData.GMoreInfo.GetValue(stringValue, uLongVal) Then
          Return New ULongAttribute(key, uLongVal)
        End If
      Case GDeclaration.EAttributeType.EDate
        Dim dateVal As Date
        ' Date and DateTime parse into the same Date type, so only the EMoreInfoType argument
        ' decides which text format is expected.
        If GData.GMoreInfo.GetValue(stringValue, GData.GDeclaration.EMoreInfoType.EDate, dateVal) Then
          Return New DateAttribute(key, dateVal)
        End If
      Case GDeclaration.EAttributeType.EDateTime
        Dim datetimeVal As Date
        If GData.GMoreInfo.GetValue(stringValue, GData.GDeclaration.EMoreInfoType.EDateTime, datetimeVal) Then
          Return New DateTimeAttribute(key, datetimeVal)
        End If
        ' Gives the same result as falling through to the final return.
        Return Nothing
      Case GDeclaration.EAttributeType.EDecimal
        ' EDecimal text comes back as a StringAttribute holding the raw text, so the result's
        ' GetAttributeType reports EString rather than EDecimal; DecimalAttribute is never built
        ' here.
        Return New StringAttribute(key, stringValue)
      Case GDeclaration.EAttributeType.EImage
        ' imageValue is not checked, so Nothing is stored as the Value.
        Return New ImageAttribute(key, imageValue)
      Case GDeclaration.EAttributeType.EBinary
        ' BinaryAttribute needs an attribute type id and a mime type, which this signature does
        ' not carry, so EBinary gives Nothing.
        Return Nothing
      Case Else
        Return Nothing
    End Select

    ' Reached only when one of the parse calls above reports failure.
    Return Nothing

  End Function

End Class

''' <summary>
''' Stores text exactly as given; the private setter fixes it after construction.
''' </summary>
Public Class StringAttribute
  Inherits AbstractAttribute

  Private _value As String = ""

  Public Property Value As String
    Get
      Return _value
    End Get
    Private Set(value As String)
      _value = value
    End Set
  End Property

  Public Sub New(key As String, value As String)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EString
  End Function

  Friend Overrides Function GetStringValue() As String
    Return Me.Value
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New StringAttribute(Me.Key, Me.Value)
  End Function
End Class

''' <summary>
''' Raw image bytes. This is the only subclass whose GetImageValue returns data, and both of its
''' text forms are empty.
''' </summary>
Public Class ImageAttribute
  Inherits AbstractAttribute

  Private _value As Byte()

  Public Property Value() As Byte()
    Get
      Return _value
    End Get
    Private Set(value As Byte())
      _value = value
    End Set
  End Property


  Public Sub New(key As String, value As Byte())
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EImage
  End Function

  Friend Overrides Function GetStringValue() As String
    Return String.Empty
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Me.Value
  End Function

  Public Overrides Overloads Function ToString() As String
    Return ""
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    ' The clone receives the same array reference, so changing a byte in one also changes it in
    ' the other.
    Return New ImageAttribute(Me.Key, Me.Value)
  End Function
End Class

''' <summary>
''' Value is an auto-property with a public setter, so a clone can be changed without touching the
''' original.
''' </summary>
Public Class IntAttribute
  Inherits AbstractAttribute

  Public Property Value As Integer = 0

  Public Sub New(key As String, value As Integer)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EInt
  End Function

  Friend Overrides Function GetStringValue() As String
    ' Formats through GMoreInfo, the same helper whose GetValue overload GetAttributeTree uses to
    ' parse this type.
    Return GMoreInfo.GetStringValue(Me.Value)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New IntAttribute(Me.Key, Me.Value)
  End Function
End Class


''' <summary>
''' Built only by direct construction, because GetAttributeTree maps EDecimal text to a
''' StringAttribute.
''' </summary>
Public Class DecimalAttribute
  Inherits AbstractAttribute

  Private _Value As Decimal = 0

  Public Property Value As Decimal
    Get
      Return _Value
    End Get
    Private Set(value As Decimal)
      _Value = value
    End Set
  End Property

  Public Sub New(key As String, value As Decimal)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EDecimal
  End Function

  Friend Overrides Function GetStringValue() As String
    ' Uses Decimal.ToString, which formats with the current culture, instead of going through
    ' GMoreInfo as the other numeric subclasses do.
    Return Me.Value.ToString
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.Value.ToString
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New DecimalAttribute(Me.Key, Me.Value)
  End Function
End Class

''' <summary>
''' Unlike IntAttribute, Value has a private setter and is fixed after construction.
''' </summary>
Public Class LongAttribute
  Inherits AbstractAttribute

  Private _value As Long = 0

  Public Property Value As Long
    Get
      Return _value
    End Get
    Private Set(value As Long)
      _value = value
    End Set
  End Property

  Public Sub New(key As String, value As Long)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.ELong
  End Function

  Friend Overrides Function GetStringValue() As String
    Return GMoreInfo.GetStringValue(Me.Value)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New LongAttribute(Me.Key, Me.Value)
  End Function
End Class

Public Class ULongAttribute
  Inherits AbstractAttribute

  ''' <summary>
  ''' Public setter, like IntAttribute.
  ''' </summary>
  Public Property Value As ULong = 0

  Public Sub New(key As String, value As ULong)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EULong
  End Function

  Friend Overrides Function GetStringValue() As String
    Return GMoreInfo.GetStringValue(Me.Value)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New ULongAttribute(Me.Key, Me.Value)
  End Function
End Class

Public Class DateAttribute
  Inherits AbstractAttribute

  ''' <summary>
  ''' The Now default is overwritten by the only constructor, so it holds only until that
  ''' constructor runs.
  ''' </summary>
  Public Property Value As Date = Now

  Public Sub New(key As String, value As Date)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EDate
  End Function

  Friend Overrides Function GetStringValue() As String
    ' The EDate format argument is all that separates this text from DateTimeAttribute's, since
    ' both hold a Date.
    Return GMoreInfo.GetStringValue(Me.Value, GData.GDeclaration.EMoreInfoType.EDate)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New DateAttribute(Me.Key, Me.Value)
  End Function
End Class

Public Class DateTimeAttribute
  Inherits AbstractAttribute

  Public Property Value As Date = Now

  Public Sub New(key As String, value As Date)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EDateTime
  End Function

  Friend Overrides Function GetStringValue() As String
    ' Uses the EDateTime format, matching the parse in GetAttributeTree for this type.
    Return GMoreInfo.GetStringValue(Me.Value, GData.GDeclaration.EMoreInfoType.EDateTime)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New DateTimeAttribute(Me.Key, Me.Value)
  End Function
End Class

Public Class BooleanAttribute
  Inherits AbstractAttribute

  ''' <summary>
  ''' Public setter, so Value can change after construction.
  ''' </summary>
  Public Property Value As Boolean = False

  Public Sub New(key As String, value As Boolean)
    Me.Key = key
    Me.Value = value
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EBoolean
  End Function

  Friend Overrides Function GetStringValue() As String
    Return GMoreInfo.GetStringValue(Me.Value)
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    Return New BooleanAttribute(Me.Key, Me.Value)
  End Function
End Class


''' <summary>
''' Carries bytes together with an attribute type id and a mime type. Its bytes are reachable only
''' through Value, because GetImageValue returns Nothing and GetStringValue is empty, so code that
''' reads the Friend accessors gets only the key and the EBinary code.
''' </summary>
Public Class BinaryAttribute
  Inherits AbstractAttribute

  Private _Value As Byte() = Nothing
  Private _MimeType As String
  Private _AttributeTypeId As String

  Public Property Value() As Byte()
    Get
      Return _Value
    End Get
    Private Set(value As Byte())
      _Value = value
    End Set
  End Property

  Public Property MimeType As String
    Get
      Return _MimeType
    End Get
    Private Set(value As String)
      _MimeType = value
    End Set
  End Property

  Public Property AttributeTypeId As String
    Get
      Return _AttributeTypeId
    End Get
    Private Set(value As String)
      _AttributeTypeId = value
    End Set
  End Property

  Public Sub New(key As String, value As Byte(), attributeTypeId As String, mimeType As String)
    Me.Key = key
    Me.Value = value
    Me.AttributeTypeId = attributeTypeId
    Me.MimeType = mimeType
  End Sub

  Friend Overrides Function GetAttributeType() As GDeclaration.EAttributeType
    Return GDeclaration.EAttributeType.EBinary
  End Function

  Friend Overrides Function GetStringValue() As String
    Return String.Empty
  End Function

  Friend Overrides Function GetImageValue() As Byte()
    Return Nothing
  End Function

  Public Overrides Overloads Function ToString() As String
    Return Me.GetStringValue
  End Function

  Public Overrides Function Clone() As AbstractAttribute
    ' All four values are passed on, and the byte array is shared with the original.
    Return New BinaryAttribute(Me.Key, Me.Value, Me.AttributeTypeId, Me.MimeType)
  End Function

End Class
End Namespace
