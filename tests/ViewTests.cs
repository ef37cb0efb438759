using System;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Exceptions;
using OBRIVIA.UI;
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

            var chart = Chart.GetHTML(null, null, "Quantity > 2", "testChart", null);

            CollectionAssert.AreEqual(new[] { "pie b 3 q red bar", "pie c 4 q red bar" },
                chart.Values.Cast<Chart.ChartData>().Select(d => d.label + " " + d.value + " " + d.serie + " " + d.backgroundColor + " " + d.chartType).ToArray());
            Assert.AreEqual("bottom", chart.Settings["LegendPosition"]);
            Assert.AreEqual(true, chart.Settings["Stacked"]);
            Assert.AreEqual("Items", chart.Title);
            Assert.AreEqual("rename", chart.Buttons["rename"].ButtonName);
        }

        [TestMethod]
        public void ChartOfSeveralSentencesGivesASeriesOfEachWithItsTypeAndLabel()
        {
            Session.LogIn("admin");

            var values = Chart.GetHTML(null, null, null, "testMixedChart", null).Values.Cast<Chart.ChartData>();

            CollectionAssert.AreEqual(new[] { "Plan 2 line Alpha", "Build 1 line Alpha", "Test 1 line Alpha", "Ship 10 bar Beta" },
                values.Select(d => d.label + " " + d.value + " " + d.chartType + " " + d.chartLabel).ToArray());
        }

        [TestMethod]
        public void ChartWithoutSentenceFailsAndSettingsAreFoundByName()
        {
            Session.LogIn("admin");

            var error = Assert.ThrowsException<LocalizedException>(() => Chart.GetHTML(null, null, null, "testChartNoSql", null));

            Assert.AreEqual("You not specify data source", error.Message);
            Assert.AreEqual("top", Chart.GetSettings("Default").Settings["LegendPosition"]);
        }

        [TestMethod]
        public void NetworkMapGivesTheRowAndItsRelationsLinkedToIt()
        {
            Session.LogIn("admin");

            var map = Network.GetData("sysTestProject", "ProjectId = -1", null, false, 0, 10, null, null);

            CollectionAssert.AreEqual(new[] { "11 Projects sysTestProject", "12 Tasks sysTestTask", "13 Namesakes namesakes" },
                map.Nodes.Select(n => n[BaseModule.KEY_ID] + " " + n["DESCRIPCION"] + " " + n["NOMBREOBJETO"]).ToArray());
            Assert.IsTrue(map.Nodes.All(n => (string)n["WHEREOBJETO"] == "ProjectId = -1"));
            CollectionAssert.AreEqual(new[] { "11-12", "11-13" }, map.Edges.Select(e => e["DESDE"] + "-" + e["HASTA"]).ToArray());
        }

        [TestMethod]
        public void NetworkDetailsGiveTheRelatedRowsLinkedToTheirParentNode()
        {
            Session.LogIn("admin");

            var map = Network.GetData("sysTestTask", null, null, true, 12, 13, "sysTestProject", "ProjectId = -1");

            CollectionAssert.AreEqual(new[] { "14 Task Plan sysTestTask sysTestTask.TaskId = -1", "15 Task Build sysTestTask sysTestTask.TaskId = -2", "16 Task Test sysTestTask sysTestTask.TaskId = -3" },
                map.Nodes.Select(n => n[BaseModule.KEY_ID] + " " + n["DESCRIPCION"] + " " + n["NOMBREOBJETO"] + " " + n["WHEREOBJETO"]).OrderBy(n => n).ToArray());
            CollectionAssert.AreEqual(new[] { "12-14", "12-15", "12-16" }, map.Edges.Select(e => e["DESDE"] + "-" + e["HASTA"]).OrderBy(e => e).ToArray());
        }

        [TestMethod]
        public void SchedulerViewsStopAtTheirHiddenStrings()
        {
            Session.LogIn("admin");

            var view = Assert.ThrowsException<LocalizedException>(() => SchedulerView.GetSchedulerConfig("testScheduler"));
            var events = Assert.ThrowsException<LocalizedException>(() => SchedulerView.GetSchedulerViewConfig("", "", "testScheduler", "2030-05-01", "2030-05-31", null,
                new[] { new SchedulerView.SchedulerConfigResult { ObjectName = "sysTestEvent", Key = new System.Collections.Generic.List<string> { "EventId" } } }));
            var year = Assert.ThrowsException<LocalizedException>(() => SchedulerYear.GetSchedulerYearConfig("", "", "testScheduler", "2030-01-01", "2030-12-31", null, ""));

            Assert.AreEqual("hidden string oc.Kb is not part of the project", view.Message);
            Assert.AreEqual("hidden string oc.A is not part of the project", events.Message);
            Assert.AreEqual("hidden string oc.Kb is not part of the project", year.Message);
            Assert.AreEqual(0, SchedulerView.GetSchedulerViewConfig("", "", "testScheduler", "2030-05-01", "2030-05-31", null, new SchedulerView.SchedulerConfigResult[0]).Length);
        }
    }
}
