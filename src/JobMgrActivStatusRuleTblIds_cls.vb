' Keeps a list of database table ids for active-status rules. ToString reports how many are
' selected, and the list starts out empty.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports System.Xml.Serialization

<Serializable()>
Public Class JobMgrActivStatusRuleTblIds_cls
    Private _JobControlActivStatusRuleDBTblIds As List(Of String)
    ''' <summary>
    ''' defines a list of database table ids, that should be triggered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <DisplayName("JobMgr Activ Status Rules")> _
    <Description("Defines JobControl Activ Status Rules ")> _
    <XmlElement("JobControlActivStatusRuleDBTblIds")> _
    Public Property JobControlActivStatusRuleDBTblIds() As List(Of String)
        Get
            Return _JobControlActivStatusRuleDBTblIds
        End Get
        Set(ByVal value As List(Of String))
            _JobControlActivStatusRuleDBTblIds = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Example: two ids give "2 rules selected".
        Return String.Format("{0} rules selected", JobControlActivStatusRuleDBTblIds.Count)

    End Function


    Public Sub New()
        ' Starts with an empty list, so ToString can read Count on a new instance.
        Me.JobControlActivStatusRuleDBTblIds = New List(Of String)
    End Sub

End Class
