/*
 * Tests the chart, network map, scheduler, kanban, planner and timeline views, always logged in as
 * "admin", against module settings and rows expected in the test database. Most checks flatten
 * each returned row into one string, so the order and content of a view's output are compared at
 * once. Several views combine an object filter, an additional filter, a stored search id and
 * filterHelper values. The tests check how these narrow the rows returned and, for kanban and
 * timeline, what filter is handed back to the client.
 */
using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class ViewTests
    {
        [TestMethod]
        public void ChartGivesTheModulesValuesWithinTheAdditionalFilterAndItsSettings()
        {
            Session.LogIn("admin");

            // Each value is flattened as label, value, series, colour and chart type. "Quantity >
            // 2" leaves "pie b" (3) and "pie c" (4), both in the red bar series "q".
            var chart = Chart.GetHTML(null, null, "Quantity > 2", "testChart", null);

            CollectionAssert.AreEqual(new[] { "pie b 3 q red bar", "pie c 4 q red bar" },
                chart.Values.Cast<Chart.ChartData>().Select(d => d.label + " " + d.value + " " + d.serie + " " + d.backgroundColor + " " + d.chartType).ToArray());
            // Settings keep their types: Stacked is compared with the bool true, not with a
            // string.
            Assert.AreEqual("bottom", chart.Settings["LegendPosition"]);
            Assert.AreEqual(true, chart.Settings["Stacked"]);
            Assert.AreEqual("Items", chart.Title);
            Assert.AreEqual("rename", chart.Buttons["rename"].ButtonName);
        }

        [TestMethod]
        public void ChartOfSeveralSentencesGivesASeriesOfEachWithItsTypeAndLabel()
        {
            Session.LogIn("admin");

            // A module with several SQL sentences gives points that each carry their own chart
            // type and label. Three "line" points come under Alpha, then one "bar" point under
            // Beta.
            var values = Chart.GetHTML(null, null, null, "testMixedChart", null).Values.Cast<Chart.ChartData>();

            CollectionAssert.AreEqual(new[] { "Plan 2 line Alpha", "Build 1 line Alpha", "Test 1 line Alpha", "Ship 10 bar Beta" },
                values.Select(d => d.label + " " + d.value + " " + d.chartType + " " + d.chartLabel).ToArray());
        }

        [TestMethod]
        public void ChartWithoutSentenceFailsAndSettingsAreFoundByName()
        {
            Session.LogIn("admin");

            // A chart module with no SQL sentence is refused with the message compared below.
            // GetSettings still finds the "Default" settings by name on their own.
            var error = Assert.ThrowsException<LocalizedException>(() => Chart.GetHTML(null, null, null, "testChartNoSql", null));

            Assert.AreEqual("You not specify data source", error.Message);
            Assert.AreEqual("top", Chart.GetSettings("Default").Settings["LegendPosition"]);
        }

        [TestMethod]
        public void NetworkMapGivesTheRowAndItsRelationsLinkedToIt()
        {
            Session.LogIn("admin");

            // The project row becomes node 11, and its two relations become nodes 12 and 13. Each
            // relation is linked from 11 by an edge whose DESDE and HASTA hold the node ids.
            var map = Network.GetData("sysTestProject", "ProjectId = -1", null, false, 0, 10, null, null);

            CollectionAssert.AreEqual(new[] { "11 Project Alpha sysTestProject", "12 Tasks sysTestTask", "13 Namesakes namesakes" },
                map.Nodes.Select(n => n[BaseModule.KEY_ID] + " " + n["DESCRIPCION"] + " " + n["NOMBREOBJETO"]).ToArray());
            // Every node at this level carries the root filter unchanged in WHEREOBJETO.
            Assert.IsTrue(map.Nodes.All(n => (string)n["WHEREOBJETO"] == "ProjectId = -1"));
            CollectionAssert.AreEqual(new[] { "11-12", "11-13" }, map.Edges.Select(e => e["DESDE"] + "-" + e["HASTA"]).ToArray());
        }

        [TestMethod]
        public void NetworkDetailsGiveTheRelatedRowsLinkedToTheirParentNode()
        {
            Session.LogIn("admin");

            // This call expands the Tasks node 12 for the same project filter. Each task row
            // becomes a node numbered from 14, with its own key filter in WHEREOBJETO and an edge
            // from 12.
            var map = Network.GetData("sysTestTask", null, null, true, 12, 13, "sysTestProject", "ProjectId = -1");

            // Nodes and edges are sorted before comparing, so the order in which the map returns
            // them does not matter.
            CollectionAssert.AreEqual(new[] { "14 Task Plan sysTestTask sysTestTask.TaskId = -1", "15 Task Build sysTestTask sysTestTask.TaskId = -2", "16 Task Test sysTestTask sysTestTask.TaskId = -3" },
                map.Nodes.Select(n => n[BaseModule.KEY_ID] + " " + n["DESCRIPCION"] + " " + n["NOMBREOBJETO"] + " " + n["WHEREOBJETO"]).OrderBy(n => n).ToArray());
            CollectionAssert.AreEqual(new[] { "12-14", "12-15", "12-16" }, map.Edges.Select(e => e["DESDE"] + "-" + e["HASTA"]).OrderBy(e => e).ToArray());
        }

        [TestMethod]
        public void SchedulerViewsStopAtTheirHiddenStrings()
        {
            Session.LogIn("admin");

            // All three scheduler calls are expected to stop with a LocalizedException, and their
            // messages are compared below as they stand.
            var view = Assert.ThrowsException<LocalizedException>(() => SchedulerView.GetSchedulerConfig("testScheduler"));
            var events = Assert.ThrowsException<LocalizedException>(() => SchedulerView.GetSchedulerViewConfig("", "", "testScheduler", "2030-05-01", "2030-05-31", null,
                new[] { new SchedulerView.SchedulerConfigResult { ObjectName = "sysTestEvent", Key = new System.Collections.Generic.List<string> { "EventId" } } }));
            var year = Assert.ThrowsException<LocalizedException>(() => SchedulerYear.GetSchedulerYearConfig("", "", "testScheduler", "2030-01-01", "2030-12-31", null, ""));

            Assert.AreEqual("hidden string oc.Kb is not part of the project", view.Message);
            Assert.AreEqual("hidden string oc.A is not part of the project", events.Message);
            Assert.AreEqual("hidden string oc.Kb is not part of the project", year.Message);
            // With an empty array of object configurations, the event call returns an empty result
            // and does not throw.
            Assert.AreEqual(0, SchedulerView.GetSchedulerViewConfig("", "", "testScheduler", "2030-05-01", "2030-05-31", null, new SchedulerView.SchedulerConfigResult[0]).Length);
        }

        [TestMethod]
        public void KanbanGivesTheBoardsColumnsAndItsCardsInTheSettingsOrder()
        {
            Session.LogIn("admin");

            // Columns and cards are compared in the order returned. The board's title,
            // description, id and stored order are joined into one string so that one assertion
            // checks them all.
            var board = Kanban.GetKanban("sysTestProject", "ProjectId = -1", "testKanban", null, null, null);

            CollectionAssert.AreEqual(new[] { "todo To do", "done Done" }, board.Columns.Select(c => c["ColumnId"] + " " + c["Descrip"]).ToArray());
            CollectionAssert.AreEqual(new[] { "BUILD todo", "TEST done", "PLAN todo" }, board.Cards.Select(c => c["Caption"] + " " + c["Status"]).ToArray());
            Assert.AreEqual("Board Alpha / Project -1 / -1 / -2,-1,-3", board.Title + " / " + board.Descrip + " / " + board.BoardId + " / " + board.BoardOrder);
            // Defaults carries the board row's key, ProjectId, as the number -1 and not as text.
            Assert.AreEqual(-1, board.Defaults["ProjectId"]);
            // The board names sysTestTaskMove as the process to run when a card changes column,
            // which the column test below calls directly.
            Assert.AreEqual("sysTestTaskMove", board.KanbanSettings.onChangeColumnProcess);
            Assert.AreEqual("rename", board.Buttons["rename"].ButtonName);
        }

        [TestMethod]
        public void KanbanSearchKeepsTheCardsItsValuesSelect()
        {
            Session.LogIn("admin");

            var board = Kanban.GetKanban("sysTestProject", "ProjectId = -1", "testKanban", null, "7e570000-0000-4000-8000-000000000002", new[] { new filterHelper { PropertyName = "Status", Value = "todo" } });

            CollectionAssert.AreEqual(new[] { "BUILD", "PLAN" }, board.Cards.Select(c => c["Caption"]).ToArray());
            var all = Kanban.GetKanban("sysTestProject", "ProjectId = -1", "testKanban", null, "7e570000-0000-4000-8000-000000000004", new filterHelper[0]);
            // The first search's clause adds its own condition, Position < 3, to the Status value
            // passed in. The second search id contributes no clause at all.
            Assert.AreEqual("(ProjectId = -1) AND ((sysTestTask.Position < 3) and sysTestTask.Status = 'todo') | ProjectId = -1", board.FilterObjectWhere + " | " + all.FilterObjectWhere,
                "the filter handed on takes the search's clause once, and none when the search gives none");
        }

        [TestMethod]
        public void KanbanColumnGivesItsCardsAndAMovedCardRunsTheBoardsProcess()
        {
            Session.LogIn("admin");

            var moved = Process.ExecProcessChain("sysTestTaskMove", "sysTestTask", "TaskId = -4", new[] { new KeyValuePairs("Status", "done") });
            var done = Kanban.GetKanbanColumn("sysTestProject", "ProjectId = -2", "testKanban", null, "done", null, null);
            var searched = Kanban.GetKanbanColumn("sysTestProject", "ProjectId = -2", "testKanban", null, "done", "7e570000-0000-4000-8000-000000000004", new filterHelper[0]);
            Process.ExecProcessChain("sysTestTaskMove", "sysTestTask", "TaskId = -4", new[] { new KeyValuePairs("Status", "todo") });

            Assert.IsTrue(moved.Success);
            CollectionAssert.AreEqual(new[] { "SHIP" }, done.Cards.Select(c => c["Caption"]).ToArray());
            CollectionAssert.AreEqual(new[] { "SHIP" }, searched.Cards.Select(c => c["Caption"]).ToArray(), "a search that gives no clause keeps the column's cards");
            // The kanban module "testKanbanNone" cannot be built and is refused with the message
            // key KanbanViewError.
            var error = Assert.ThrowsException<LocalizedException>(() => Kanban.GetKanban("sysTestProject", "ProjectId = -1", "testKanbanNone", null, null, null));
            Assert.AreEqual("KanbanViewError", error.Message);
        }

        [TestMethod]
        public void PlannerGivesTheWeeksGroupsCardsAndDraggableCards()
        {
            Session.LogIn("admin");

            // 2030-05-08 is a Wednesday, so the planner opens the week from Monday 2030-05-06 to
            // Sunday 2030-05-12. The additional filter ResourceId <> 'cy' leaves only the groups
            // ann and bob.
            var planner = Planner.GetPlannerConfig("sysTestTask", null, "testPlanner", null, "ProjectId = -1", "ResourceId <> 'cy'", null, "2030-05-08", null, null, null);

            Assert.AreEqual("2030-05-06 2030-05-12 byResource Tasks", planner.StartDate.ToString("yyyy-MM-dd") + " " + planner.EndDate.ToString("yyyy-MM-dd") + " " + planner.PlannerInitMode + " " + planner.PlannerName);
            CollectionAssert.AreEqual(new[] { "ann", "bob" }, planner.ItemGroups.Select(g => (string)g["resourceid"]).ToArray());
            CollectionAssert.AreEqual(new[] { "Plan ann 2030-05-06 taskCard", "Build bob 2030-05-07 taskCard", "Test ann 2030-05-09 taskCard" },
                planner.Items.Items.Select(c => c["title"] + " " + c["resource"] + " " + c["startdate"] + " " + c["classname"]).ToArray());
            // Polish appears only among the draggable cards, kept apart from the cards placed in
            // the week.
            CollectionAssert.AreEqual(new[] { "Polish" }, planner.Items.ItemsDraggable.Select(c => c["title"]).ToArray());
            Assert.AreEqual("taskCard", planner.PlannerModes.Single().CardsMode.Single().ModeCardId);

            // The same call is repeated under es-ES, where dates read day first, and the week's
            // cards must still come out. The finally block restores the thread's culture so other
            // tests keep their own.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("es-ES");
            try
            {
                planner = Planner.GetPlannerConfig("sysTestTask", null, "testPlanner", null, "ProjectId = -1", "ResourceId <> 'cy'", null, "2030-05-08", null, null, null);
                CollectionAssert.AreEqual(new[] { "Plan", "Build", "Test" }, planner.Items.Items.Select(c => c["title"]).ToArray(), "cards under a day-month culture");
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [TestMethod]
        public void PlannerCellGivesItsCardsAndAPlannerWithoutModesSaysSo()
        {
            Session.LogIn("admin");

            // In byResource mode, the cell for bob on 2030-05-07 holds only Build, which matches
            // that card's date in the test above.
            var cell = Planner.GetCellListCards("byResource", "2030-05-07", "bob");
            var draggables = Planner.GetCardModeDraggableCards("taskCard", "TaskId < 0");
            // A planner module with no modes does not throw; it returns a config whose
            // ErrorMessage says so.
            var empty = Planner.GetPlannerConfig("sysTestTask", null, "testPlannerEmpty", null, null, null, null, "2030-05-08", null, null, null);

            CollectionAssert.AreEqual(new[] { "Build" }, cell.Items.Select(c => c["title"]).ToArray());
            CollectionAssert.AreEqual(new[] { "Polish" }, draggables.ItemsDraggable.Select(c => c["title"]).ToArray());
            Assert.AreEqual("The planner has no modes.", empty.ErrorMessage);
        }

        [TestMethod]
        public void TimelineGivesTheRecordsItemsAndTheirGroupsAndRefusesAPlainFilter()
        {
            Session.LogIn("admin");
            // The object filter must reach GetTimeline encrypted with Encryption. ObjectWhere
            // hands it back in that same encrypted form, and decrypting it yields the original
            // text.
            var encryption = new Encryption();

            var timeline = Timeline.GetTimeline(null, "testTimeline", "sysTestTask", encryption.Encrypt("ProjectId = -1"), null, null);

            // Titles are sorted and groups are compared as a set, so the order of items and groups
            // does not matter.
            CollectionAssert.AreEqual(new[] { "Build", "Plan", "Test" }, timeline.Items.Select(i => (string)i["Title"]).OrderBy(t => t).ToArray());
            CollectionAssert.AreEquivalent(new[] { "ann", "bob" }, timeline.Groups.Select(g => (string)g["Resource"]).ToArray());
            Assert.AreEqual("ProjectId = -1", encryption.DeCrypt(timeline.ObjectWhere));
            Assert.AreEqual("{\"owner\": \"admin\"} moveTask", timeline.TimelineSetting.CustomOptions + " " + timeline.TimelineSetting.OnMoveFunction);
            Assert.IsTrue(timeline.TimelineSetting.CanEditPropertyStartDate && timeline.TimelineSetting.EntityConfiguration.CanUpdate);
            Assert.AreEqual("rename", timeline.Toolbar["rename"].ButtonName);
            // A filter passed in plain text is refused, and only the start of the error message is
            // checked.
            var error = Assert.ThrowsException<LocalizedException>(() => Timeline.GetTimeline(null, "testTimeline", "sysTestTask", "ProjectId = -1", null, null));
            StringAssert.StartsWith(error.Message, "The object filter is not in the expected encrypted form.");
        }

        [TestMethod]
        public void TimelineSearchKeepsTheItemsItsValuesSelect()
        {
            Session.LogIn("admin");
            string searchId = Convert.ToString(new DataManager("obrivia").GetValue("select flxFilter_Searches_Id from flxFilter_Searches where flxFilter_Searches_Name = 'Tasks'"));

            var timeline = Timeline.GetTimeline(null, "testTimeline", "sysTestTask", new Encryption().Encrypt("ProjectId = -1"), searchId, new[] { new filterHelper { PropertyName = "Status", Value = "todo" } });

            CollectionAssert.AreEqual(new[] { "Build", "Plan" }, timeline.Items.Select(i => (string)i["Title"]).OrderBy(t => t).ToArray());
        }
    }
}
