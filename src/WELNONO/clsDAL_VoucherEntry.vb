''' <summary>Voucher entries. The screens that create it call none of its members.</summary>
Public Class clsDAL_VoucherEntry
End Class
