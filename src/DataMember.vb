' Defines the message shapes exchanged with several outside systems, each nested inside one holder
' class so callers reach them as DataMember plus the inner name. Each class is read or written by
' a data-contract serializer, which uses the property names exactly as wire names and the Order
' values as member order. Members marked EmitDefaultValue False are left out when they hold their
' type's default. IsRequired False lets incoming messages omit them without failing.
Imports System.Runtime.Serialization

Public Class DataMember
    <DataContract()>
    Public Class OrdersZOMEDS
        ''' <summary>
        ''' Id and Status keep the default EmitDefaultValue, so they are written even when Nothing
        ''' or False; only Reason is dropped when Nothing.
        ''' </summary>
        <DataMember(Order:=0)>
        Public Property Id As String

        <DataMember(Order:=1)>
        Public Property Status As Boolean

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Reason As String

    End Class

    <DataContract()>
    Public Class OrdersRetailio
        ''' <summary>
        ''' uniqueId is always written, 0 included, while every later member is omitted when it
        ''' holds its default.
        ''' </summary>
        <DataMember(Order:=0)>
        Public Property uniqueId As Integer

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property erpReferenceId As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property orderStatus As String

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property reason As String

        <DataMember(Order:=4, isRequired:=False, EmitDefaultValue:=False)>
        Public Property invoiceNumber As String

        ''' <summary>
        ''' Omitted only when Nothing; an empty list is not a default value, so it is still written
        ''' as an empty collection.
        ''' </summary>
        <DataMember(Order:=5, isRequired:=False, EmitDefaultValue:=False)>
        Public Property bouncedItems As List(Of InvalidItemRetailio)
    End Class

    <DataContract()>
    Public Class InvalidItemRetailio
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property distributorItemCode As String

        ''' <summary>
        ''' A zero quantity is omitted, so a reader sees the same result as when the member is
        ''' absent.
        ''' </summary>
        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property bouncedQuantity As Integer
    End Class


    <DataContract()>
    Public Class OrdStatusOG
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Transaction_No As Integer

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Stockist_Client_id As Integer

        ''' <summary>
        ''' Because Integer defaults to 0, Status = 0 produces no Status member at all; the same
        ''' holds for the other three members here.
        ''' </summary>
        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Status As Integer

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property RefOrderID As Integer

    End Class

    <DataContract()>
    Public Class OrdStatusSELTEVEL
        ''' <summary>
        ''' Wire names follow each property's exact spelling and casing, which differs between these
        ''' classes, so renaming a property changes the message.
        ''' </summary>
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property orderId As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property status As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property message As String

    End Class

    <DataContract()>
    Public Class OrdStatusWN
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property distributorId As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property invoiceNo As String

        ''' <summary>
        ''' Left out when it still holds Date.MinValue, the default for an unset Date.
        ''' </summary>
        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property distributorInvoiceDate As Date

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property distributorInvoiceNo As String

        ''' <summary>
        ''' success = 0 is omitted, while 1 is written.
        ''' </summary>
        <DataMember(Order:=4, isRequired:=False, EmitDefaultValue:=False)>
        Public Property success As Integer

    End Class

    <DataContract()>
    Public Class OrdStatusPHR
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property FirmId As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property OrderNo As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property PartyCode As String

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Status As String

        ''' <summary>
        ''' A public field rather than a property; data-contract serialization reads and writes
        ''' fields marked this way the same as properties, and Order 4 places it between Status and
        ''' InvoiceNo.
        ''' </summary>
        <DataMember(Order:=4, isRequired:=False, EmitDefaultValue:=False)>
        Public UploadDate As String

        <DataMember(Order:=5, isRequired:=False, EmitDefaultValue:=False)>
        Public Property InvoiceNo As String

        <DataMember(Order:=6, isRequired:=False, EmitDefaultValue:=False)>
        Public Property InvoiceDate As String

        <DataMember(Order:=7, isRequired:=False, EmitDefaultValue:=False)>
        Public Property OrderDate As String

        ''' <summary>
        ''' Amounts, dates and quantities in this class and in OrdDetailsPHR are strings, so they
        ''' pass through unparsed and their formatting is up to whoever fills them.
        ''' </summary>
        <DataMember(Order:=8, isRequired:=False, EmitDefaultValue:=False)>
        Public Property InvoiceAmt As String

        <DataMember(Order:=9, isRequired:=False, EmitDefaultValue:=False)>
        Public Property OrderDetails As List(Of OrdDetailsPHR)

    End Class

    <DataContract()>
    Public Class OrdDetailsPHR
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Item As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property ItemDetailId As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property OrderedQty As String

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property ProcessedQty As String

        <DataMember(Order:=4, isRequired:=False, EmitDefaultValue:=False)>
        Public Property ProcessedPTR As String

        <DataMember(Order:=5, isRequired:=False, EmitDefaultValue:=False)>
        Public Property ProcessedMRP As String

    End Class


    <DataContract()>
    Public Class OrdStatusDORSARIO
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property order_id As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property order_status As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property UpdateStatus As String

        <DataMember(Order:=3, isRequired:=False, EmitDefaultValue:=False)>
        Public Property delivery_date As String

    End Class

    <DataContract()>
    Public Class OrdStatusMEDLEY
        <DataMember(Order:=0, isRequired:=False, EmitDefaultValue:=False)>
        Public Property orderId As String

        <DataMember(Order:=1, isRequired:=False, EmitDefaultValue:=False)>
        Public Property MedleyOrderId As String

        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property EasysolOrderId As String

        ''' <summary>
        ''' Shares Order 2 with EasysolOrderId; members with equal Order are sorted by name, so
        ''' EasysolOrderId comes first and Remarks last.
        ''' </summary>
        <DataMember(Order:=2, isRequired:=False, EmitDefaultValue:=False)>
        Public Property Remarks As String

    End Class

    ''' <summary>
    ''' Has no data members, so it serializes to an empty element or object.
    ''' </summary>
    <DataContract()>
    Public Class DispatchStmt
    End Class
End Class
