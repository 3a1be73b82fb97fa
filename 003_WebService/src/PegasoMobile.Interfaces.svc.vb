Partial Public Class PegasoMobile
    Implements TelnoVanWS.PegasoMobile.IPegasoMobile, TelnoVanWS.ComplaintPortal.ICommercialComplaintsAPI,
               TelnoVanWS.ActivityReport.IActivityReport, TelnoVanWS.HumanResources.IHumanResourcesAPI

End Class
