' Wraps the rptSalesSummaryMain report as a component that a report cache reaches through
' ICachedReport. CreateReport builds a new report on every call. The cache settings are fixed in
' the property getters.
Imports System
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel

<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedrptSalesSummaryMain
    Inherits System.ComponentModel.Component
    Implements ICachedReport

    ' Methods
    Public Sub New()
        MyBase.New
    End Sub

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim rpt As New rptSalesSummaryMain
        ' The new report takes this component's Site, so both belong to the same container.
        rpt.Site = Me.Site
        Return rpt
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        ' Returns Nothing whatever the request holds, so no request-specific key is supplied.
        Return Nothing
    End Function


    ' Properties
    Public Overridable Property CacheTimeOut As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            ' Every setter in this class is empty, so assigned values are dropped and each getter
            ' keeps its fixed result.
            Return CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As TimeSpan)
        End Set
    End Property

    Public Overridable Property IsCacheable As Boolean Implements ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

End Class
