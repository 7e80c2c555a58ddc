Public Class ServicoTipoVolumeExtra
End Class
