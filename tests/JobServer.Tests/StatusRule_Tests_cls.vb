Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.Xml.Serialization

''' <summary>
''' Checks name matching, info text, XML round trip, collection summaries and PropertyGrid editing
''' of job manager activation status rules.
''' </summary>
Public Class StatusRule_Tests_cls

    <Fact>
    Public Sub LikeNameMatchesEachEntryWithWildcardsCaseAndEnvironmentValues()
        Environment.SetEnvironmentVariable("TESTHOST", "Env-Host")
        ' Name holds several entries separated by ";": an exact name, an environment variable
        ' reference and a wildcard pattern.
        Dim rule_lc As New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobComputer, "plm-host-01;%TESTHOST%;job-host-*", JobMgrActivStatusEnum.Inactiv, "")
        ' Matching ignores case.
        Assert.True(rule_lc.LikeName("PLM-HOST-01"))
        Assert.True(rule_lc.LikeName("env-host"))
        Assert.True(rule_lc.LikeName("Job-Host-17"))
        Assert.False(rule_lc.LikeName("plm-host-02"))
        ' The entry %TESTHOST% is expanded to Env-Host before comparing, so the literal text no
        ' longer matches.
        Assert.False(rule_lc.LikeName("%TESTHOST%"))

        Dim suffix_lc As New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobRule, "job-host-01", JobMgrActivStatusEnum.Inactiv, "")
        ' For JobRule the whole name must match. JobRulesViaProcessGroup also accepts a name with
        ' a dotted group prefix, such as group1.job-host-01.
        Assert.False(suffix_lc.LikeName("group1.job-host-01"))
        suffix_lc.Type = JobMgrActivStatusTypeEnum.JobRulesViaProcessGroup
        Assert.True(suffix_lc.LikeName("group1.job-host-01"))
        ' A rule built without arguments matches no host.
        Assert.False(New JobMgrActivStatusRule_cls().LikeName("plm-host-01"))
    End Sub

    <Fact>
    Public Sub InfoStringReportsActivationAndRemembersHostAndTime()
        Dim activ_lc As New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobComputer, "plm-host-01", JobMgrActivStatusEnum.Activ, "maintenance", "Export") With {.Reason = "disk full"}
        ' Labels are padded with dots to 18 characters before the colon. The time is written as
        ' day.month.year hours:minutes:seconds, and an Activ status gives "Activated at".
        Assert.Equal("Activated at......: 15.12.2026 08:30:00" & vbCrLf &
                     "Reason............: disk full" & vbCrLf &
                     "Job Client........: plm-host-01" & vbCrLf &
                     "Job Packet........: Export" & vbCrLf &
                     "JobCtrlActiv Rule.: Type:[JobComputer] Name:[plm-host-01] Status:[Activ]" & vbCrLf &
                     "Description.......: maintenance",
                     activ_lc.InfoStringGet("plm-host-01", New DateTime(2026, 12, 15, 8, 30, 0)))

        Dim inactiv_lc As New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.JobComputer, "job-host-*", JobMgrActivStatusEnum.Inactiv, "back")
        Dim first_lc = inactiv_lc.InfoStringGet("job-host-02", New DateTime(2026, 12, 15, 9, 0, 0))
        ' Without a Reason, the Reason line is left out, and Inactiv gives "Deactivated at".
        Assert.StartsWith("Deactivated at....: 15.12.2026 09:00:00" & vbCrLf & "Job Client........: job-host-02" & vbCrLf, first_lc)
        ' "#Current#" with DateTime.MinValue yields the same text as before, so the host and time
        ' of the previous call are kept in the rule and reused.
        Assert.Equal(first_lc, inactiv_lc.InfoStringGet("#Current#", DateTime.MinValue))

        ' Without a RuleName, ToString lists type, name, status and description. Once a RuleName
        ' is set, it shows only that.
        Assert.Equal("Type:[JobComputer] Name:[job-host-*] Status:[Inactiv] Description:[back]", inactiv_lc.ToString())
        inactiv_lc.RuleName = "Night"
        Assert.Equal("Rule: Night", inactiv_lc.ToString())
    End Sub

    <Fact>
    Public Sub RuleComesBackFromItsXmlText()
        Dim rule_lc As New JobMgrActivStatusRule_cls(JobMgrActivStatusTypeEnum.Site, "site-*", JobMgrActivStatusEnum.Activ, "note", "Export") With {
            .RuleName = "Night", .IsActiv = False, .SendEMail = True, .EMailConfiguration = "Admins", .Reason = "why", .JobMgrTblId = "7"}
        ' Every field set above, including IsActiv False and SendEMail True, must come back from
        ' the XML text.
        Dim copy_lc = JobMgrActivStatusRule_cls.XMLTextToObject(rule_lc.XMLTextGet())
        Assert.Equal(rule_lc.ToString(), copy_lc.ToString())
        Assert.Equal({"site-*", "note", "Export", "Admins", "why", "7"}, {copy_lc.Name, copy_lc.Description, copy_lc.JobPacketName, copy_lc.EMailConfiguration, copy_lc.Reason, copy_lc.JobMgrTblId})
        Assert.Equal(JobMgrActivStatusTypeEnum.Site, copy_lc.Type)
        Assert.Equal(JobMgrActivStatusEnum.Activ, copy_lc.Status)
        Assert.False(copy_lc.IsActiv)
        Assert.True(copy_lc.SendEMail)
    End Sub

    <Fact>
    Public Sub RuleCollectionsCountAndWriteTheirIds()
        Dim list_lc As New JobMgrActivStatusList_cls()
        list_lc.JobControlActivStatusRules.AddRange({New JobMgrActivStatusRule_cls(), New JobMgrActivStatusRule_cls() With {.IsActiv = False}, New JobMgrActivStatusRule_cls()})
        ' One of the three rules has IsActiv False, so the active count is 2. The other two, left
        ' at their defaults, count as active.
        Assert.Equal("rules:3 (n) // active rules:2 (n)", list_lc.ToString())

        Dim ids_lc As New JobMgrActivStatusRuleTblIds_cls()
        ids_lc.JobControlActivStatusRuleDBTblIds.AddRange({"11", "12"})
        Assert.Equal("2 rules selected", ids_lc.ToString())
        Dim xml_lc As New StringWriter()
        Dim serializer_lc As New XmlSerializer(GetType(JobMgrActivStatusRuleTblIds_cls))
        serializer_lc.Serialize(xml_lc, ids_lc)
        ' Each id is written as its own element, named after the list property. The Replace calls
        ' turn bare LF into CRLF and then fold a doubled CR back, so the text matches whichever
        ' line ending the writer used.
        Assert.Contains("<JobControlActivStatusRuleDBTblIds>11</JobControlActivStatusRuleDBTblIds>" & vbCrLf & "  <JobControlActivStatusRuleDBTblIds>12</JobControlActivStatusRuleDBTblIds>", xml_lc.ToString().Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        Dim copy_lc = CType(serializer_lc.Deserialize(New StringReader(xml_lc.ToString())), JobMgrActivStatusRuleTblIds_cls)
        Assert.Equal({"11", "12"}, copy_lc.JobControlActivStatusRuleDBTblIds)
    End Sub

    ''' <summary>
    ''' Stands in for the PropertyGrid's drop-down service: picks the entry pick_lp, if any.
    ''' </summary>
    Private Class DropDownService_cls
        Implements IServiceProvider, IWindowsFormsEditorService
        ''' <summary>
        ''' -1 means no entry is picked, which leaves the current value.
        ''' </summary>
        Public Pick_lp As Integer = -1
        ''' <summary>
        ''' Set when the editor closes the drop-down after a pick.
        ''' </summary>
        Public Closed_lp As Boolean

        ''' <summary>
        ''' Returns itself for any service type, so the editor finds its IWindowsFormsEditorService
        ''' here.
        ''' </summary>
        Public Function GetService(serviceType_p As Type) As Object Implements IServiceProvider.GetService
            Return Me
        End Function
        Public Sub DropDownControl(control_p As Control) Implements IWindowsFormsEditorService.DropDownControl
            ' Picks at once, where a real drop-down would wait for the user. The editor's control
            ' must be a ListBox.
            If Pick_lp >= 0 Then DirectCast(control_p, ListBox).SelectedIndex = Pick_lp
        End Sub
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
            Closed_lp = True
        End Sub
        Public Function ShowDialog(dialog_p As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            Return DialogResult.None
        End Function
    End Class

    <Fact>
    Public Sub PropertyGridShowsBrowsablePropertiesInOrderAndEditsTheMailConfiguration()
        Dim rule_lc As New JobMgrActivStatusRule_cls()
        ' A PropertyGrid asks the type's converter for the browsable properties, as here.
        Dim converter_lc = TypeDescriptor.GetConverter(rule_lc)
        Assert.True(converter_lc.GetPropertiesSupported())
        ' BrowsableAttribute.Yes drops hidden properties. The expected order is not alphabetical,
        ' so it comes from the converter's ordering.
        Dim names_lc = converter_lc.GetProperties(Nothing, rule_lc, {BrowsableAttribute.Yes}).Cast(Of PropertyDescriptor)().Select(Function(property_lc) property_lc.Name)
        Assert.Equal({"IsActiv", "RuleName", "Description", "Type", "Name", "Status", "SendEMail", "EMailConfiguration"}, names_lc)

        ' The mail configuration names live in a shared list, so they stay set for later tests in
        ' this process.
        JobManagerMailConfigsEditor_cls.JobManagerMailConfigs.AddRange({"Default", "Admins"})
        Dim editor_lc = CType(TypeDescriptor.GetProperties(rule_lc)("EMailConfiguration").GetEditor(GetType(UITypeEditor)), UITypeEditor)
        Assert.Equal(UITypeEditorEditStyle.DropDown, editor_lc.GetEditStyle(Nothing))
        Dim picked_lc As New DropDownService_cls With {.Pick_lp = 1}
        ' Picking index 1 returns "Admins" and closes the drop-down.
        Assert.Equal("Admins", editor_lc.EditValue(Nothing, picked_lc, "Default"))
        Assert.True(picked_lc.Closed_lp)
        ' With no pick, the current value is returned unchanged, and Nothing stays Nothing.
        Assert.Equal("Default", editor_lc.EditValue(Nothing, New DropDownService_cls(), "Default"))
        Assert.Null(editor_lc.EditValue(Nothing, New DropDownService_cls(), Nothing))
        ' A provider without the editor service leaves the value as it was.
        Assert.Equal("Default", editor_lc.EditValue(Nothing, New System.ComponentModel.Design.ServiceContainer(), "Default"))
    End Sub

End Class
