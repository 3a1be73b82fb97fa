Option Strict On
Option Explicit On


Partial Public Class GestioneConfigurazioneEtichette
End Class
