' Holds an ApproveResult in a data-contract structure whose only serialized member is
' ApproveProjectResult, so the result is sent nested under that name rather than at the top level.
Imports System.Web
Imports System.Web.Caching
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Formatting
Imports System.Globalization.CultureInfo
Imports TelnoVan.SelnovanPortals
Imports TelnoVan.Logging
Imports TelnoVan.SelnovanBusiness
Imports TelnoVan.LogJson
Imports PWKernel.FilterBuilder
Imports System.Runtime.Caching
Imports System.Web.HttpContext
Imports System.Runtime.Serialization
Imports PWKernel

Namespace PrjApproval

#Region "Moduli Approvazione"

    <DataContractAttribute()>
    Public Structure WrapperApproveResult
        <DataMember()> Public ApproveProjectResult As ApproveResult
    End Structure

#End Region

End Namespace
