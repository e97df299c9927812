' Wraps a private ArrayList of EMailAddress objects in typed members; the Add overloads store a
' given address or build one from its text plus a name, a type or both.
#Region "Imports"

Imports System.ComponentModel
Imports System.Collections

#End Region

Namespace Mapi
#Region "EMailAddressCollection"
Public Class EMailAddressCollection
    Implements IEnumerable

    ''' <summary>
    ''' Only EMailAddress values or Nothing ever enter this list, so the cast in Item always holds.
    ''' </summary>
    Dim coll As ArrayList

#Region "Constructor"
    Sub New()
        coll = New ArrayList()
    End Sub
#End Region

#Region "Methods"

    Public Sub Add(ByVal address As EMailAddress)
        coll.Add(address)
    End Sub

    Public Sub Add(ByVal address As String, ByVal name As String)
        coll.Add(New EMailAddress(address, name))
    End Sub

    Public Sub Add(ByVal address As String, ByVal type As EMailAddressTypeEnum)
        coll.Add(New EMailAddress(address, type))
    End Sub

    Public Sub Add(ByVal address As String, ByVal name As String, ByVal type As EMailAddressTypeEnum)
        coll.Add(New EMailAddress(address, name, type))
    End Sub

#End Region

#Region "Properties"
    Default Property Item(ByVal index As Integer) As EMailAddress
        Get
            Item = CType(coll.Item(index), EMailAddress)
        End Get
        Set(ByVal Value As EMailAddress)
            coll.Item(index) = Value
        End Set
    End Property
    ReadOnly Property Count() As Integer
        Get
            Count = coll.Count()
        End Get
    End Property
#End Region

    Public Sub Remove(ByVal recip As EMailAddress)
        ' Removes only the first element equal to recip; when nothing matches, the list is left
        ' unchanged.
        coll.Remove(recip)
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
        ' Throws ArgumentOutOfRangeException for an index outside 0 to Count-1.
        coll.RemoveAt(index)
    End Sub
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Yields items as Object and fails if the list changes during enumeration.
        GetEnumerator = coll.GetEnumerator
    End Function
End Class
#End Region
End Namespace
