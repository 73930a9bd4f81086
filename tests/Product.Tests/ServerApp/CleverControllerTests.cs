using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ApplicationDataDLL;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using Newtonsoft.Json;
using ServerApp;
using ServerApp.Clever;
using ServerApp.Clever.Controllers;
using Xunit;

namespace Product.Tests.ServerApp
{
    public class CleverControllerTests
    {
        readonly ServerAppAdapter _adapter = new ServerAppAdapter();
        readonly ButtonX _apply = new ButtonX { Enabled = false }, _import = new ButtonX { Enabled = true };
        readonly SisConfiguration _config = new SisConfiguration { ImportSource = new SisImportSourceOption { Option = SisImportOption.Clever } };

        // The server's CLEVER_GET_INFO answer: a RetrieveInfo as JSON, with ErrorMessage set where it has none.
        static string InfoAnswer(string districtId, string error = "") => JsonConvert.SerializeObject(new RetrieveInfo
        {
            ErrorMessage = error,
            District = new global::Clever.District { Id = error == "" ? districtId : "", Name = error == "" ? "North District" : "" },
            Schools = error == "" ? new[] { new global::Clever.School { Id = "s1", Name = "Hill School" } } : new global::Clever.School[0]
        });

        [Fact]
        public void AdminUsers_AddButton_MovesTheConsoleUserIntoTheAdminList()
        {
            var rights = new[] { new clsAccessRight2 { EntityName = "bob" }, new clsAccessRight2 { EntityName = "amy" } };
            var combo = new ComboBox();
            var list = new ListViewEx();
            var add = new ButtonX();
            var controller = new AdminUsersController(_apply, combo, list, add, new ButtonX(), new LabelX(), _import,
                () => rights.GetEntityNamesForAllUsers(), new Bitmap(1, 1), _adapter);
            _config.AdminUsers.Add("amy");
            controller.Initialise(_config);
            Assert.Equal(new[] { "bob" }, combo.Items.Cast<string>());

            combo.SelectedIndex = 0;
            add.PerformClick();

            Assert.Equal(new[] { "amy", "bob" }, _config.AdminUsers.OrderBy(u => u));
            Assert.Empty(combo.Items);
            Assert.True(_apply.Enabled);
            Assert.False(_import.Enabled);
        }

        [Fact]
        public void ImportSchedule_Checking_EnablesTheTimeAndTheSchedule()
        {
            var check = new CheckBoxX();
            var time = new DateTimePicker();
            new ImportScheduleController(_apply, check, time, new LabelX(), _import, _adapter).Initialise(_config);
            Assert.False(time.Enabled);

            check.Checked = true;

            Assert.True(_config.IsImportScheduleEnabled);
            Assert.True(time.Enabled);
            Assert.Equal(time.Value, _config.ScheduledImportTime);
            Assert.True(_apply.Enabled);
        }

        [Fact]
        public void DeleteAll_Confirmed_SendsRemoveAllGroupsAndClearsTheIds()
        {
            var remove = new ButtonX();
            var schools = new ListViewEx();
            schools.Items.Add("s1");
            _config.DistrictId = "d1";
            _config.SchoolIds.Add("s1");
            new DeleteAllController(_apply, remove, new TextBoxX(), new TextBoxX { Text = "d1" }, schools, new CheckBoxX { Checked = true },
                new DateTimePicker(), _import, _adapter).Initialise(_config);

            _adapter.DialogAnswer = DialogResult.No;
            remove.PerformClick();
            Assert.Empty(_adapter.Sent);

            _adapter.DialogAnswer = DialogResult.Yes;
            remove.PerformClick();
            Assert.Equal(new[] { "CLEVER_REMOVE_ALL_GROUPS" }, _adapter.SentCommands);
            Assert.Equal("", _config.DistrictId);
            Assert.Empty(_config.SchoolIds);
            Assert.Empty(schools.Items);
            Assert.False(_config.IsImportScheduleEnabled);
        }

        [Fact]
        public void AccessRights_Unticking_ChangesTheTeachersRights()
        {
            var boxes = Enumerable.Range(0, 8).Select(i => new CheckBoxX()).ToArray();
            new AccessRightsController(_apply, boxes[0], boxes[1], boxes[2], boxes[3], boxes[4], boxes[5], boxes[6], boxes[7], new GroupBox(), _import, _adapter)
                .Initialise(_config);
            Assert.True(boxes[7].Checked);

            boxes[7].Checked = false;
            boxes[0].Checked = true;

            Assert.False(_config.AccessRights.FineGrainedSettings.CanDeleteGroup);
            Assert.True(_config.AccessRights.BasicConsoleOnly);
            Assert.True(_config.AccessRights.FineGrainedSettings.ManageGroupMembers);
            Assert.True(_apply.Enabled);
        }

        CleverIdsController CleverIds(ButtonX add, LabelX district, LabelX school, TextBoxX schoolId, TextBoxX districtId, ListViewEx schools)
        {
            var controller = new CleverIdsController(_apply, add, new ButtonX(), district, school, schoolId, districtId, schools, _import,
                new CheckBoxX(), new DateTimePicker(), _adapter, new CleverIntegration(_adapter));
            controller.Initialise(_config, new RetrieveInfo());
            return controller;
        }

        [Fact]
        public void CleverIds_AddSchool_FetchesTheDistrictAndListsTheSchool()
        {
            _adapter.Handlers["CLEVER_GET_INFO"] = p => InfoAnswer(p[0]);
            var add = new ButtonX();
            var district = new LabelX();
            var schoolId = new TextBoxX();
            var districtId = new TextBoxX();
            var schools = new ListViewEx();
            CleverIds(add, district, new LabelX(), schoolId, districtId, schools);

            districtId.Text = "d1";
            schoolId.Text = "s1";
            add.PerformClick();

            Assert.Equal(new[] { "CLEVER_GET_INFO\u0002d1" }, _adapter.Sent);
            Assert.Equal("North District", district.Text);
            Assert.Equal(new[] { "s1" }, _config.SchoolIds);
            Assert.Equal("Hill School", schools.Items[0].SubItems[1].Text);
            Assert.False(districtId.Enabled);
            Assert.True(_apply.Enabled);
        }

        [Fact]
        public void Import_ServerRequestFails_EnablesTheImportButtonAgain()
        {
            _adapter.Handlers["CLEVER_IMPORT_GROUPS"] = p => throw new InvalidOperationException("no link to the server");
            var controller = new ImportController(_import, new LabelX(), new LabelX(), _adapter);
            controller.Initialise(_config);

            Assert.ThrowsAny<Exception>(() => controller.PerformImport().Wait());

            Assert.True(_import.Enabled);
        }

        [Fact]
        public void ImportSource_ChoosingCsv_ShowsTheCsvPathsAndDisablesTheCleverIds()
        {
            var dropdown = new ComboBox();
            var label = new LabelX();
            var districtId = new TextBoxX();
            _config.StudentsCsvPath = "students.csv";
            _config.TeachersCsvPath = "teachers.csv";
            var controller = new ImportSourceController(_apply, dropdown, label, new LabelX(), new LabelX(), new ButtonX(), new ButtonX(), new TextBoxX(),
                districtId, new ListViewEx(), new CheckBoxX(), _import, _adapter);
            controller.Initialise(_config, new RetrieveInfo { District = new global::Clever.District { Name = "North District" } });
            Assert.Equal("Clever import selected", label.Text);

            dropdown.SelectedIndex = 1;
            controller.OnImportSourceChanged(dropdown, EventArgs.Empty);

            Assert.Equal(SisImportOption.Csv, _config.ImportSource.Option);
            Assert.Equal("students.csv\nteachers.csv", label.Text);
            Assert.False(districtId.Enabled);
            Assert.False(_import.Enabled);
            Assert.True(_apply.Enabled);
        }

        [Fact]
        public void UsernameMapping_ChoosingEmail_SetsThePreferenceTheServerReads()
        {
            var dropdown = new ComboBox();
            var controller = new UsernameMappingController(_apply, dropdown, _import, _adapter);
            controller.Initialise(_config);
            Assert.Equal("District username", ((UsernameMappingOption)dropdown.SelectedItem).Text);

            dropdown.SelectedIndex = 1;
            controller.OnUsernameMappingChanged(dropdown, EventArgs.Empty);

            Assert.Equal(CleverUsernamePreference.PreferEmail, _config.UsernameMappingPreference);
            Assert.True(_apply.Enabled);
        }
    }
}
