' Declares data contracts that map snake_case serialized keys onto .NET properties, so a
' DataContract serializer can read and write account activity records. AlpacaPayload carries
' account header fields plus lists of TradeActivity and FeeActivity entries. AlpacaCustom carries
' an account number, a currency and a list of GenericAlpaca items. Transaction keeps every field
' as a string. GenericAlpaca stores price, quantities and net amount as Decimal, requires id and
' activity_type, omits default values on output and computes a hash from its public properties by
' reflection.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization

<DataContract>
Public Class AlpacaPayload
    ''' <summary>
    ''' Only members marked DataMember take part in the contract, and the Name values, not the
    ''' property names, must match the keys in the serialized data.
    ''' </summary>
    <DataMember(Name:="creation_date")>
    Public Property CreationDate As String

    <DataMember(Name:="correspondent")>
    Public Property Correspondent As String

    <DataMember(Name:="account_no")>
    Public Property AccountNo As String

    <DataMember(Name:="master_account_no")>
    Public Property MasterAccountNo As String

    <DataMember(Name:="account_name")>
    Public Property AccountName As String

    <DataMember(Name:="representative")>
    Public Property Representative As String

    <DataMember(Name:="currency")>
    Public Property Currency As String

    ''' <summary>
    ''' No list is created here, so when trade_activities is absent from the input this stays
    ''' Nothing and callers must check before iterating; the same holds for fee_activities.
    ''' </summary>
    <DataMember(Name:="trade_activities")>
    Public Property TradeActivities As List(Of TradeActivity)

    <DataMember(Name:="fee_activities")>
    Public Property FeeActivities As List(Of FeeActivity)
End Class
<DataContract>
Public Class TradeActivity
    <DataMember(Name:="symbol")>
    Public Property Symbol As String

    <DataMember(Name:="cusip")>
    Public Property Cusip As String

    <DataMember(Name:="side")>
    Public Property Side As String

    ''' <summary>
    ''' Quantity, price and amounts are kept as the text received, so any arithmetic on them needs
    ''' parsing by the caller first.
    ''' </summary>
    <DataMember(Name:="qty")>
    Public Property Qty As String

    <DataMember(Name:="price")>
    Public Property Price As String

    <DataMember(Name:="gross_amount")>
    Public Property GrossAmount As String

    ''' <summary>
    ''' Fee entries are typed only as Object, so the contract places no shape on the items in this
    ''' list.
    ''' </summary>
    <DataMember(Name:="fees")>
    Public Property Fees As List(Of Object)

    <DataMember(Name:="net_amount")>
    Public Property NetAmount As String

    <DataMember(Name:="trade_date")>
    Public Property TradeDate As String

    <DataMember(Name:="trade_time")>
    Public Property TradeTime As String

    <DataMember(Name:="settle_date")>
    Public Property SettleDate As String

    <DataMember(Name:="asset_type")>
    Public Property AssetType As String

    <DataMember(Name:="note")>
    Public Property Note As String

    <DataMember(Name:="status")>
    Public Property Status As String

    <DataMember(Name:="capacity")>
    Public Property Capacity As String

    <DataMember(Name:="execution_id")>
    Public Property ExecutionId As String

    <DataMember(Name:="order_id")>
    Public Property OrderId As String
End Class
<DataContract>
Public Class FeeActivity
    <DataMember(Name:="entry_type")>
    Public Property EntryType As String

    <DataMember(Name:="gross_amount")>
    Public Property GrossAmount As String

    <DataMember(Name:="description")>
    Public Property Description As String

    <DataMember(Name:="status")>
    Public Property Status As String
End Class

''' <summary>
''' Groups GenericAlpaca records under one account number and currency; Transactions stays Nothing
''' when the transactions key is missing.
''' </summary>
<DataContract>
Public Class AlpacaCustom
    <DataMember(Name:="account_no")>
    Public Property AccountNo As String

    <DataMember(Name:="currency")>
    Public Property Currency As String

    <DataMember(Name:="transactions")>
    Public Property Transactions As List(Of GenericAlpaca)
End Class

<DataContract>
Public Class Transaction
    <DataMember(Name:="id")>
    Public Property Id As String

    <DataMember(Name:="activity_type")>
    Public Property ActivityType As String

    <DataMember(Name:="activity_sub_type")>
    Public Property ActivitySubType As String

    ''' <summary>
    ''' The brackets escape the VB keyword Date; this property reads the key _date, while
    ''' GenericAlpaca.DateValue maps to the key date, so one source key does not fill both.
    ''' </summary>
    <DataMember(Name:="_date")>
    Public Property [Date] As String

    <DataMember(Name:="net_amount")>
    Public Property NetAmount As String

    <DataMember(Name:="description")>
    Public Property Description As String

    <DataMember(Name:="status")>
    Public Property Status As String

    <DataMember(Name:="transaction_time")>
    Public Property TransactionTime As String

    <DataMember(Name:="type")>
    Public Property Type As String

    <DataMember(Name:="price")>
    Public Property Price As String

    <DataMember(Name:="qty")>
    Public Property Quantity As String

    <DataMember(Name:="side")>
    Public Property Side As String

    <DataMember(Name:="symbol")>
    Public Property Symbol As String

    ''' <summary>
    ''' leaves_qty and cum_qty are strings here, while GenericAlpaca holds them as Decimal.
    ''' </summary>
    <DataMember(Name:="leaves_qty")>
    Public Property LeavesQty As String

    <DataMember(Name:="order_id")>
    Public Property OrderId As String

    <DataMember(Name:="cum_qty")>
    Public Property CumulativeQty As String

    <DataMember(Name:="order_status")>
    Public Property OrderStatus As String

    <DataMember(Name:="cusip")>
    Public Property Cusip As String

    <DataMember(Name:="per_share_amount")>
    Public Property PerShareAmount As String

    <DataMember(Name:="corporate_action_id")>
    Public Property CorporateActionId As String
End Class

''' <summary>
''' Serializable is also applied, but with DataContract present the contract serializer handles only
''' the members marked DataMember.
''' </summary>
<Serializable()>
<DataContract>
Public Class GenericAlpaca

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Seeds with 17, folds in the hash of each non-Nothing public instance property, then the
    ''' runtime type, and finally mixes high bits downward, so two objects with equal property
    ''' values and the same type get equal hashes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim hash As Int32 = 17
        For Each pi As System.Reflection.PropertyInfo In Me.GetType().GetProperties(
            Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            ' Decimal properties come back boxed and are never Nothing, so they always feed the
            ' hash, even at zero; only Nothing strings are skipped.
            Dim value As Object = pi.GetValue(Me)
            If Not value Is Nothing Then
                ' Multiplying by 23L widens to Long, so the step cannot overflow, and Mod keeps
                ' the sign of the sum, so the result always fits CInt. Example: hash 17 and a
                ' value hash of 5 give 17*23+5 = 396; a value hash of -1000 gives 391-1000 = -609.
                hash = CInt((hash * 23L + value.GetHashCode()) Mod Integer.MaxValue)
            End If
        Next
        ' Folding in the runtime type keeps an instance of a derived type from hashing the same as
        ' a base instance with equal values.
        hash = CInt((hash * 19L + Me.GetType().GetHashCode()) Mod Integer.MaxValue)
        ' The right shift on Integer is arithmetic, so the sign bit is copied in; the Xor spreads
        ' the high bits into the low ones.
        hash = hash Xor (hash >> 15)
        Return hash
    End Function

    ''' <summary>
    ''' IsRequired makes deserialization fail when the id key is missing from the input.
    ''' </summary>
    <DataMember(Name:="id", IsRequired:=True)>
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property

    Private _Id As String
    ''' <summary>
    ''' EmitDefaultValue False leaves this member out of the output when it is Nothing; on the
    ''' Decimal members below, the same setting leaves them out when they are zero.
    ''' </summary>
    <DataMember(Name:="account_id", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property AccountId() As String
        Get
            Return _AccountId
        End Get
        Set(value As String)
            _AccountId = value
        End Set
    End Property

    Private _AccountId As String
    <DataMember(Name:="per_share_amount", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property PerShareAmount() As String
        Get
            Return _PerShareAmount
        End Get
        Set(value As String)
            _PerShareAmount = value
        End Set
    End Property

    Private _PerShareAmount As String
    <DataMember(Name:="transaction_time", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property TransactionTime() As String
        Get
            Return _TransactionTime
        End Get
        Set(value As String)
            _TransactionTime = value
        End Set
    End Property

    Private _TransactionTime As String
    ''' <summary>
    ''' Type has no DataMember, so the contract serializer neither reads nor writes it, yet it still
    ''' feeds GetHashCode.
    ''' </summary>
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Private _Type As String
    ''' <summary>
    ''' Because Price is a Decimal, a zero value is not written out and an absent key reads back as
    ''' zero, so a missing price looks the same as a real zero.
    ''' </summary>
    <DataMember(Name:="price", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Price() As Decimal
        Get
            Return _Price
        End Get
        Set(value As Decimal)
            _Price = value
        End Set
    End Property

    Private _Price As Decimal
    <DataMember(Name:="qty", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Qty() As Decimal
        Get
            Return _Qty
        End Get
        Set(value As Decimal)
            _Qty = value
        End Set
    End Property

    Private _Qty As Decimal
    <DataMember(Name:="side", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Side() As String
        Get
            Return _Side
        End Get
        Set(value As String)
            _Side = value
        End Set
    End Property

    Private _Side As String
    <DataMember(Name:="symbol", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(value As String)
            _Symbol = value
        End Set
    End Property

    Private _Symbol As String
    <DataMember(Name:="leaves_qty", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property LeavesQty() As Decimal
        Get
            Return _LeavesQty
        End Get
        Set(value As Decimal)
            _LeavesQty = value
        End Set
    End Property

    Private _LeavesQty As Decimal
    <DataMember(Name:="order_id", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property OrderId() As String
        Get
            Return _OrderId
        End Get
        Set(value As String)
            _OrderId = value
        End Set
    End Property

    Private _OrderId As String
    <DataMember(Name:="cum_qty", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property CumQty() As Decimal
        Get
            Return _CumQty
        End Get
        Set(value As Decimal)
            _CumQty = value
        End Set
    End Property

    Private _CumQty As Decimal
    <DataMember(Name:="order_status", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property OrderStatus() As String
        Get
            Return _OrderStatus
        End Get
        Set(value As String)
            _OrderStatus = value
        End Set
    End Property

    Private _OrderStatus As String
    ''' <summary>
    ''' Required like id, so deserialization fails when activity_type is missing.
    ''' </summary>
    <DataMember(Name:="activity_type", IsRequired:=True)>
    Public Property ActivityType() As String
        Get
            Return _ActivityType
        End Get
        Set(value As String)
            _ActivityType = value
        End Set
    End Property

    Private _ActivityType As String
    <DataMember(Name:="activity_sub_type", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property ActivitySubType() As String
        Get
            Return _ActivitySubType
        End Get
        Set(value As String)
            _ActivitySubType = value
        End Set
    End Property

    Private _ActivitySubType As String
    <DataMember(Name:="date", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property DateValue() As String
        Get
            Return _DateValue
        End Get
        Set(value As String)
            _DateValue = value
        End Set
    End Property

    Private _DateValue As String
    ''' <summary>
    ''' NetAmount is a Decimal here but a string in Transaction and TradeActivity, so copying
    ''' between these types needs parsing.
    ''' </summary>
    <DataMember(Name:="net_amount", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property NetAmount() As Decimal
        Get
            Return _NetAmount
        End Get
        Set(value As Decimal)
            _NetAmount = value
        End Set
    End Property

    Private _NetAmount As Decimal
    <DataMember(Name:="description", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Private _Description As String
    <DataMember(Name:="status", IsRequired:=False, EmitDefaultValue:=False)>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    Private _Status As String
End Class
