''' <summary>
''' A serializable EmpCod and TermCod pair, one entry in DTOProxyActualizacionEstadoBridge.ListaPOS.
''' </summary>
<Serializable()> _
Public Class DTOProxyPOS
	Public Property EmpCod As String
	Public Property TermCod As String
End Class
