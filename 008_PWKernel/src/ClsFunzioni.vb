' Base class named by FunzioniOfferteVendita.CopiaOfferta.vb (Inherits ClsFunzioni); defined nowhere else, and the class uses none of its members.
Public MustInherit Class ClsFunzioni
End Class
