''' <summary>
''' EAKSaleInvImp declares one of these and calls nothing on it.
''' </summary>
Friend Class clsBase64Coder
End Class
