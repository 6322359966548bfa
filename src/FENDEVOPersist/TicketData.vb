' Represents the identification a ticket item carries: either a data carrier descriptor or a
' barcode with its symbology. GetIdentificationTree reads the ticket item's identification type
' and text and builds the matching subclass, or returns Nothing when there is none. Both
' subclasses keep their values read-only after construction, order by their text form and test
' equality field by field.
Imports GData

Namespace FENDEVOPersist
Public MustInherit Class AbstractIdentification

  Public Shared Function GetIdentificationTree(ByVal ticketItem As GTicketItem) As AbstractIdentification
    ' Or evaluates both sides, so ticketItem.Identification must not be Nothing even when the type
    ' is ENone.
    If ticketItem.IdentificationType = GDeclaration.EIdentificationType.ENone Or
                 String.IsNullOrEmpty(ticketItem.Identification.Value) Then
      Return Nothing
    Else
      ' Barcode and QR code share one class and differ only in symbology; any identification type
      ' not listed leaves the Select and returns Nothing.
      Select Case ticketItem.IdentificationType
        Case GDeclaration.EIdentificationType.EDataCarrierDescriptor
          Return New DataCarrierDescriptor(ticketItem.Identification.Value)
        Case GDeclaration.EIdentificationType.EBarcodeIdentification
          Return New BarcodeIdentification(ticketItem.Identification.Value, BarcodeSymbologyEnum.Interleaved_2Of5)
        Case GDeclaration.EIdentificationType.EQRCodeIdentification
          Return New BarcodeIdentification(ticketItem.Identification.Value, BarcodeSymbologyEnum.QR_Code)
      End Select
    End If
    Return Nothing
  End Function

  Public MustOverride Function Clone() As AbstractIdentification
End Class

Public Class BarcodeIdentification
  Inherits AbstractIdentification
  Implements IComparable(Of BarcodeIdentification)

#Region "Members"
  Private _Identificator As String

  Private _Symbology As BarcodeSymbologyEnum
#End Region

#Region "Properties"
  Public ReadOnly Property Identificator As String
    Get
      Return Me._Identificator
    End Get
  End Property

  Public ReadOnly Property Symbology As BarcodeSymbologyEnum
    Get
      Return Me._Symbology
    End Get
  End Property
#End Region

#Region "ctor"

  Public Sub New(ByVal Identificator As String, ByVal Symbology As BarcodeSymbologyEnum)
    Me._Identificator = Identificator
    Me._Symbology = Symbology
  End Sub

  Public Sub New(ByVal identification As BarcodeIdentification)
    Me.New(identification.Identificator, identification.Symbology)
  End Sub

#End Region

#Region "Functions"
  Public Overrides Function ToString() As String
    Return Me.Identificator
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    If TypeOf obj IsNot BarcodeIdentification Then
      Return False
    End If

    Dim other As BarcodeIdentification = CType(obj, BarcodeIdentification)
    ' Equality needs both the same text and the same symbology. CompareTo looks at text only, so
    ' two barcodes with equal text and different symbology compare as 0 yet are not Equal.
    Return Me.Identificator = other.Identificator AndAlso Me.Symbology = other.Symbology

  End Function

  Public Function CompareTo(ByVal other As BarcodeIdentification) As Integer Implements IComparable(Of BarcodeIdentification).CompareTo
    ' String.CompareTo is culture-sensitive, and passing Nothing as other raises a
    ' NullReferenceException.
    Return Me.ToString.CompareTo(other.ToString)
  End Function

  Public Overrides Function Clone() As AbstractIdentification
    Return New BarcodeIdentification(Me.Identificator, Me.Symbology)
  End Function

#End Region

End Class

Public Class DataCarrierDescriptor
  Inherits AbstractIdentification
  Implements IComparable(Of DataCarrierDescriptor)

#Region "Members"
  Private _ChipId As String

  Private _SerialNumber As String

  Private _LuhnNumber As Short
#End Region

#Region "Properties"
  Public ReadOnly Property ChipId As String
    Get
      Return Me._ChipId
    End Get
  End Property

  Public ReadOnly Property SerialNumber As String
    Get
      Return Me._SerialNumber
    End Get
  End Property


  Public ReadOnly Property LuhnNumber As Short
    Get
      Return Me._LuhnNumber
    End Get
  End Property
#End Region

#Region "ctor"
  Public Sub New(ByVal chipId As String, ByVal serialNumber As String, ByVal luhnNumber As Short)
    Me._ChipId = chipId
    Me._SerialNumber = serialNumber
    Me._LuhnNumber = luhnNumber
  End Sub

  ''' <summary>
  ''' Parses "chip-serial-luhn". For example, "A1-0042-07" gives ChipId "A1", SerialNumber "0042"
  ''' and LuhnNumber 7. Fewer than three parts raises IndexOutOfRangeException, a non-numeric or
  ''' out-of-range third part raises InvalidCastException or OverflowException, and parts after the
  ''' third are ignored.
  ''' </summary>
  Public Sub New(ByVal dataCarrierString As String)
    Dim parts() As String = dataCarrierString.Split("-"c)
    Me._ChipId = parts(0)
    Me._SerialNumber = parts(1)
    Me._LuhnNumber = CType(parts(2), Short)
  End Sub

  Public Sub New(ByVal identification As DataCarrierDescriptor)
    Me.New(identification.ChipId, identification.SerialNumber, identification.LuhnNumber)
  End Sub

#End Region

#Region "Functions"
  Public Overrides Function ToString() As String
    ' The Luhn number is written without leading zeros, so "A1-0042-07" parsed and printed again
    ' becomes "A1-0042-7".
    Return Me.ChipId & "-" & Me.SerialNumber & "-" & Me.LuhnNumber.ToString
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    If TypeOf obj IsNot DataCarrierDescriptor Then
      Return False
    End If

    Dim other As DataCarrierDescriptor = CType(obj, DataCarrierDescriptor)
    ' Compares the fields rather than the text, so descriptors whose Luhn text differed only in
    ' leading zeros are equal.
    Return Me.ChipId = other.ChipId AndAlso Me.SerialNumber = other.SerialNumber AndAlso
           Me.LuhnNumber = other.LuhnNumber

  End Function

  Public Function CompareTo(ByVal other As DataCarrierDescriptor) As Integer Implements IComparable(Of DataCarrierDescriptor).CompareTo
    Return Me.ToString.CompareTo(other.ToString)
  End Function

  Public Overrides Function Clone() As AbstractIdentification
    Return New DataCarrierDescriptor(Me.ChipId, Me.SerialNumber, Me.LuhnNumber)
  End Function

#End Region

End Class
End Namespace
