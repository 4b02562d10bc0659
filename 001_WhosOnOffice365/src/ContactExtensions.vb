' Get-or-add helpers for the Exchange Web Services contact dictionaries, so callers can set fields
' on an entry without checking for it first.
Imports Microsoft.Exchange.WebServices.Data

Public Module ContactExtensions
    Public Function GetOrCreateNew(ByRef dictionary As PhysicalAddressDictionary, key As PhysicalAddressKey) As PhysicalAddressEntry
        ' A missing key gets a blank entry stored under it, which is then returned.
        If Not dictionary.Contains(key) Then dictionary(key) = New PhysicalAddressEntry
        Return dictionary(key)
    End Function

    Public Function GetOrCreateNew(ByRef dictionary As EmailAddressDictionary, key As EmailAddressKey) As EmailAddress
        If Not dictionary.Contains(key) Then dictionary(key) = New EmailAddress
        Return dictionary(key)
    End Function
End Module
