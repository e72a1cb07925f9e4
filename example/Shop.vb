Imports Dordania.TrueView.Domain.Attributes
Imports Dordania.TrueView.Persistence

''' <summary>
''' A person or firm that the shop deals with.
''' </summary>
<EntityClass()> _
Public Class Party
    ''' <summary>
    ''' Named OID, so the template takes it as the key, and Customer inherits it, so Customer is no
    ''' value object either.
    ''' </summary>
    Public Property OID As Integer
    <StringAttribute(MaxLength:=100)> _
    Public Property Name As String
End Class

''' <summary>
''' A subclass, with a back-collection of the orders that refer to it.
''' </summary>
<EntityClass()> _
Public Class Customer
    Inherits Party
    ''' <summary>
    ''' IList(Of Order) implements IEnumerable(Of Order), so it gets an entity-list template, and
    ''' Order holds no list of Customer, so this is OneToMany.
    ''' </summary>
    Public Property Orders As IList(Of Order) = New List(Of Order)
    <Entity(Relationship:=EntityAttribute.RelationshipType.Composition)> _
    Public Property Address As Address
    ''' <summary>
    ''' 8000 is above the MaxVarCharSize of 4000 that the SQL Server and Oracle databases carry.
    ''' </summary>
    <StringAttribute(MaxLength:=8000)> _
    Public Property Notes As String
End Class

''' <summary>
''' A value object: it has no OID.
''' </summary>
<EntityClass()> _
Public Class Address
    ''' <summary>
    ''' Address has no OID, so it is a value object and its class starts Unmapped.
    ''' </summary>
    Public Property Street As String
    Public Property City As String
End Class

Public Enum OrderStatus
    Open
    Shipped
    Cancelled
End Enum

<EntityClass()> _
Public Class Order
    Public Property OID As Integer
    ''' <summary>
    ''' Customer holds no Order reference, only a list of them, so this is ManyToOne.
    ''' </summary>
    Public Property Customer As Customer
    Public Property Status As OrderStatus
    Public Property PaidAt As Nullable(Of DateTime)
    Public Property Lines As IList(Of OrderLine) = New List(Of OrderLine)
    Public Property Payment As IPayment
    <Entity(Relationship:=EntityAttribute.RelationshipType.Composition)> _
    Public Property AccessDetails As AccessDetails
End Class

''' <summary>
''' Holds no reference back to its order.
''' </summary>
<EntityClass()> _
Public Class OrderLine
    Public Property OID As Integer
    Public Property Product As Product
    Public Property Quantity As Integer
End Class

<EntityClass()> _
Public Class Product
    ''' <summary>
    ''' A Guid key, whose primitive template's kind is Identifier.
    ''' </summary>
    Public Property OID As Guid
    Public Property Name As String
    ''' <summary>
    ''' Category holds a list of Product back, so both lists are ManyToMany.
    ''' </summary>
    Public Property Categories As IList(Of Category) = New List(Of Category)
End Class

<EntityClass()> _
Public Class Category
    Public Property OID As Integer
    Public Property Name As String
    Public Property Products As IList(Of Product) = New List(Of Product)
End Class

''' <summary>
''' An interface with an entity template, and CardPayment and CashPayment count as its subclasses
''' when all three are loaded.
''' </summary>
<EntityClass()> _
Public Interface IPayment
    Property OID As Integer
End Interface

<EntityClass()> _
Public Class CardPayment
    Implements IPayment
    Public Property OID As Integer Implements IPayment.OID
    Public Property CardNumber As String
End Class

<EntityClass()> _
Public Class CashPayment
    Implements IPayment
    Public Property OID As Integer Implements IPayment.OID
    Public Property Amount As Decimal
End Class
