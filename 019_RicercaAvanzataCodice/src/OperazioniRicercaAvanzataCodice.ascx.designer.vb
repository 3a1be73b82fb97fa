Option Strict Off
Option Explicit On

Partial Public Class OperazioniRicercaAvanzataCodice

End Class
