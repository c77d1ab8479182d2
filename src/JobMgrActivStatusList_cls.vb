' Holds the editable list of active-status rules and gives a summary of how many are defined and
' how many are switched on. The constructor creates an empty list.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel

<Serializable()>
Public Class JobMgrActivStatusList_cls
    Private _JobControlActivStatusRules As List(Of JobMgrActivStatusRule_cls)
    <DisplayName("JobMgr Activ Status Rules collections")>
    <Description("Please define the 'Job Control Activ Status Rules' that will be triggered, " & _
                 "when this Result Classification matches")>
    Public Property JobControlActivStatusRules() As List(Of JobMgrActivStatusRule_cls)
        Get
            Return _JobControlActivStatusRules
        End Get
        Set(ByVal value As List(Of JobMgrActivStatusRule_cls))
            _JobControlActivStatusRules = value
        End Set
    End Property

    ''' <summary>
    ''' returns the ToString
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Dim ActivCount As Integer = 0
        ' Example: three rules of which two have IsActiv set give "rules:3 (n) // active rules:2
        ' (n)".
        If JobControlActivStatusRules.Count > 0 Then
            ActivCount = JobControlActivStatusRules.Where(Function(rule) rule.IsActiv = True).Count
        End If

        Return String.Format("rules:{0} (n) // active rules:{1} (n)", _
                             JobControlActivStatusRules.Count, _
                             ActivCount)
    End Function

    Public Sub New()
        ' Starts with an empty list, so ToString can read Count on a new instance.
        Me.JobControlActivStatusRules = New List(Of JobMgrActivStatusRule_cls)
    End Sub

End Class
