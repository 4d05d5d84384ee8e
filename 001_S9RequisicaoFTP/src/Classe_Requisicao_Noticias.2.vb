Partial Public Class Classe_Requisicao_Noticias
    Inherits Classe_Requisicao


#Region "Funções Publicas"

#End Region

#Region "Transferencia"

#End Region

End Class
