Namespace Mapi
#Region "EMailAddressTypeEnum"
''' <summary>
''' Recipient classes, valued as Simple MAPI's.
''' </summary>
Public Enum EMailAddressTypeEnum
    ''' <summary>
    ''' Numbering starts at 1, and To is the type that the address-and-name constructor picks.
    ''' </summary>
    [To] = 1
    CC = 2
    BCC = 3
End Enum
#End Region

#Region "EMailAddress"
Public Class EMailAddress

    Dim _address As String
    Dim _name As String
    Dim _type As EMailAddressTypeEnum

#Region "Constructor"
    ''' <summary>
    ''' With a name given, the type defaults to To.
    ''' </summary>
    Sub New(ByVal address As String, ByVal name As String)
        Me.New(address, name, EMailAddressTypeEnum.To)
    End Sub

    ''' <summary>
    ''' With a type given, the name stays Nothing, and the Name property reads back Nothing.
    ''' </summary>
    Sub New(ByVal address As String, ByVal type As EMailAddressTypeEnum)
        Me.New(address, Nothing, type)
    End Sub

    ''' <summary>
    ''' The values are stored without checks, so the address and name may be Nothing or empty.
    ''' </summary>
    Sub New(ByVal address As String, ByVal name As String, ByVal type As EMailAddressTypeEnum)
        _address = address
        _name = name
        _type = type
    End Sub
#End Region

#Region "Properties"
    ReadOnly Property Address() As String
        Get
            Address = _address
        End Get
    End Property
    ReadOnly Property Name() As String
        Get
            Name = _name
        End Get
    End Property
    ReadOnly Property Type() As EMailAddressTypeEnum
        Get
            Type = _type
        End Get
    End Property
#End Region
End Class
#End Region
End Namespace
