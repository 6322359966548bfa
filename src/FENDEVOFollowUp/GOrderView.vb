' Carries one order's displayed values as public fields; each GBString and GBDate field starts as
' its own new instance, so none is Nothing before assignment.
Option Strict On
Option Explicit On

Imports GBasic
Imports GDeclaration

Namespace FENDEVOFollowUp
	Public Class GOrderView
		Public InternalRef As New GBString
		Public Id As New GBString
		Public ConfirmationNumber As New GBString
		Public VoucherNumber As New GBString
		Public Partner As New GBString
		Public Contract As New GBString
		Public OrderDate As New GBDate
		Public InsertDate As New GBDate
		Public IsIntegrated As Boolean
		Public OrderAmount As Decimal
		Public OperationType As EOperationType
	End Class
End Namespace
