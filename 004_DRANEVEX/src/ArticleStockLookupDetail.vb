' Carries one read-only result row of a stock lookup: shop, shop phone, article name, location,
' size, colour, available count and what the search matched on. Values are set only through the
' full constructor and exposed through read-only properties. The private fields carry protobuf-net
' member tags, so whole arrays of results can be turned into bytes with ToByteArray and rebuilt
' with FromByteArray.
Imports System.ComponentModel
Imports System.IO
Imports PELLANOR
Imports ProtoBuf

<ProtoBuf.ProtoContract()>
Public Class ArticleStockLookupDetail
    ''' <summary>
    ''' protobuf-net uses this parameterless constructor to create instances while deserializing,
    ''' then fills the tagged fields from the data.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(shopName As String, shopPhone As String, name As String, location As String, size As String, color As String, count As Decimal, hitType As HitTypeEnum)
        mShopName = shopName
        mShopPhone = shopPhone
        mName = name
        mLocation = location
        mSize = size
        mColor = color
        mCount = count
        mHitType = hitType
    End Sub

    ''' <summary>
    ''' Tag numbers 1 to 8 identify the fields in the serialized bytes, so changing one makes
    ''' earlier data land in the wrong field or be skipped.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Private mShopName As String
    <ALTALIOAttribute(PropertyType.Visible, "", 100, "Butikk")>
    Public ReadOnly Property ShopName() As String
        Get
            Return mShopName
        End Get
    End Property

    <ProtoBuf.ProtoMember(2)>
    Private mShopPhone As String
    <ALTALIOAttribute(PropertyType.Visible, "", 100, "Tlf")>
    Public ReadOnly Property ShopPhone() As String
        Get
            Return mShopPhone
        End Get
    End Property

    <ProtoBuf.ProtoMember(3)>
    Private mName As String
    <ALTALIOAttribute(PropertyType.Visible, "", 130, "Varenavn")>
    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    <ProtoBuf.ProtoMember(4)>
    Private mLocation As String
    <ALTALIOAttribute(PropertyType.Visible, "", 80, "Lager")>
    Public ReadOnly Property Location() As String
        Get
            Return mLocation
        End Get
    End Property

    <ProtoBuf.ProtoMember(5)>
    Private mSize As String
    <ALTALIOAttribute(PropertyType.Visible, "", 80, "Størrelse")>
    Public ReadOnly Property Size() As String
        Get
            Return mSize
        End Get
    End Property

    <ProtoBuf.ProtoMember(6)>
    Private mColor As String
    <ALTALIOAttribute(PropertyType.Visible, "", 80, "Farge")>
    Public ReadOnly Property Color() As String
        Get
            Return mColor
        End Get
    End Property

    ''' <summary>
    ''' Declared as Decimal, so fractional quantities are kept exactly.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)>
    Private mCount As Decimal
    <ALTALIOAttribute(PropertyType.Visible, "0.###", 70, "Disponibelt")>
    Public ReadOnly Property Count() As Decimal
        Get
            Return mCount
        End Get
    End Property

    <ProtoBuf.ProtoMember(8)>
    Private mHitType As HitTypeEnum
    <ALTALIOAttribute(PropertyType.Visible, "", 70, "Treff på")>
    Public ReadOnly Property HitType() As HitTypeEnum
        Get
            Return mHitType
        End Get
    End Property

    ''' <summary>
    ''' The values are implicit (None 0, Ean 1, No 2) and protobuf stores the number, so reordering
    ''' the members changes the meaning of stored data.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Enum HitTypeEnum
        None
        Ean
        No
    End Enum

    ''' <summary>
    ''' Serializes the whole array into a memory stream and returns the written contents as a byte
    ''' array.
    ''' </summary>
    Public Shared Function ToByteArray(value As ArticleStockLookupDetail()) As Byte()
        Using mem As MemoryStream = New MemoryStream()
            ProtoBuf.Serializer.Serialize(mem, value)
            Return mem.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Expects bytes produced by ToByteArray; the stream is disposed before the rebuilt array is
    ''' returned.
    ''' </summary>
    Public Shared Function FromByteArray(value As Byte()) As ArticleStockLookupDetail()
        Dim retval As ArticleStockLookupDetail()
        Using mem As MemoryStream = New MemoryStream(value)
            retval = ProtoBuf.Serializer.Deserialize(Of ArticleStockLookupDetail())(mem)
        End Using
        Return retval
    End Function

End Class
