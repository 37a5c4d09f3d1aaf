' Exposes one public string constant for code to read as the vendor code.
Namespace Vision.Dog
Public Class VendorCode
    Public Const strVendorCode As String =
        "YOUR_VENDOR_CODE"
End Class
End Namespace
