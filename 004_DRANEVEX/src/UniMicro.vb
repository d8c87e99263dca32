Partial Public Class ElectronicVouchers
 Partial Public Class UniMicro
  
#Region "New"
 
#End Region
 
#Region "New accounting"
  
#Region "UM API"
#End Region
  
#End Region
 End Class
End Class
