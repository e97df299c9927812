Imports SolutionBackup.Mapi

Public Class MapiTests

    <Fact>
    Public Sub AddedAddressesReadBackAndRemove()
        ' Each of the four Add overloads is used once. Those given no type default to To.
        Dim coll As New EMailAddressCollection()
        Dim first As New EMailAddress("ann@example.org", "Ann")
        coll.Add(first)
        coll.Add("bob@example.org", "Bob")
        coll.Add("cy@example.org", EMailAddressTypeEnum.CC)
        coll.Add("di@example.org", "Di", EMailAddressTypeEnum.BCC)

        Assert.Equal(4, coll.Count)
        Assert.Same(first, coll(0))
        Assert.Equal(EMailAddressTypeEnum.To, coll(1).Type)
        Assert.Equal("Bob", coll(1).Name)
        Assert.Equal(EMailAddressTypeEnum.CC, coll(2).Type)
        Assert.Equal(New String() {"ann@example.org", "bob@example.org", "cy@example.org", "di@example.org"},
                     coll.Cast(Of EMailAddress)().Select(Function(a) a.Address))

        coll.Remove(first)
        ' After first is removed, the list is Bob, cy and di. Index 2 is therefore di, which
        ' leaves Bob and cy, whose name is Nothing.
        coll.RemoveAt(2)
        Assert.Equal(New String() {"Bob", Nothing}, coll.Cast(Of EMailAddress)().Select(Function(a) a.Name))
        ' With two entries left, index 2 is out of range.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() coll(2))
    End Sub

End Class
