/*
 * The tests read the "testScheduler" module's template and the objects of the "Test calendar"
 * scheduler, and load its sysTestEvent events for May 2030. Admin and user sessions are compared
 * for edit rights and for which events are selected. Every event query goes through May, so each
 * test only varies the user field, the filter and the token default.
 */
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.UI;

namespace OBRIVIA.Tests
{
    [TestClass]
    public class SchedulerTests
    {
        /// <summary>
        /// The table, the date range, the date/time/duration field names, the "[[Event]]"
        /// description template, the key, the color fields and the all-day field are all fixed
        /// here. The extra condition begins with " and", so it is appended to another condition,
        /// and it keeps the query to the negative test ids.
        /// </summary>
        private static Scheduler.SchedulerResult[] May(string userIdField, string filter, string tokenDefault)
            => Scheduler.GetSchedulerResult("sysTestEvent", "", "2030-05-01", "2030-05-31", "StartDate", "EndDate", "StartTime", "", "Duration", "[[Event]]",
                new[] { "EventId" }, "Color", userIdField, filter, "TextColor", " and EventId < 0", tokenDefault, "AllDay");

        [TestMethod]
        public void GetSchedulerTemplateReadsTheModulesScheduler()
        {
            Session.LogIn("admin");

            var template = Scheduler.GetSchedulerTemplate("testScheduler");

            Assert.AreEqual("Test calendar", template.SchedulerName);
            Assert.AreEqual("<b>Event</b>", template.DirectTemplate);
            Assert.AreEqual("page", template.PageType);
            Assert.AreEqual("_self", template.Target);
            Assert.IsTrue(template.DisableDrag);
        }

        [TestMethod]
        public void GetSchedulerConfigGivesEachObjectOfTheScheduler()
        {
            Session.LogIn("admin");

            var config = Scheduler.GetSchedulerConfig("Test calendar").Single();

            Assert.AreEqual("sysTestEvent", config.table);
            Assert.AreEqual("Events", config.ObjectDescrip);
            CollectionAssert.AreEqual(new[] { "EventId" }, config.key);
            Assert.AreEqual("UserId", config.UserIdField);
            Assert.IsTrue(config.CanEdit && config.CanInsert && config.CanView);
        }

        [TestMethod]
        public void GetSchedulerResultGivesTheEventsInTheRangeEndingAfterTheirDuration()
        {
            Session.LogIn("admin");

            var events = May("", "", "");

            // Ids are compared as strings in ordinal order, so "-1" sorts before "-2".
            CollectionAssert.AreEqual(new[] { "-1", "-2" }, events.Select(e => (string)e.Id[0]).OrderBy(id => id).ToArray());
            var late = events.Single(e => (string)e.Id[0] == "-1");
            Assert.AreEqual("2030-05-01 23:30", late.StartDate + " " + late.StartTime);
            // The end is derived from the start plus the Duration field. Starting at 23:30, the
            // end falls on the next date, and the hour is written without a leading zero.
            Assert.AreEqual("2030-05-02 1:00", late.EndDate + " " + late.EndTime);
            // "[[Event]]" is filled from the row and becomes "Event".
            Assert.AreEqual("red white Event", late.Color + " " + late.TextColor + " " + late.Descrip);
            Assert.IsFalse(late.AllDayField);
            Assert.IsTrue(events.Single(e => (string)e.Id[0] == "-2").AllDayField);
        }

        [TestMethod]
        public void ModuleWithoutSchedulerNameReadsItsOwnObject()
        {
            Session.LogIn("admin");

            // A module with no scheduler name resolves to the scheduler of its own object, which
            // still yields "Test calendar".
            Assert.AreEqual("Test calendar", Scheduler.GetSchedulerTemplate("testSchedulerOwn").SchedulerName);
        }

        [TestMethod]
        public void RoleWithoutUpdateRightMayNotEditTheSchedulersEvents()
        {
            Session.LogIn("user");

            var config = Scheduler.GetSchedulerConfig("Test calendar").Single();

            // The user role can still view the events, but both edit and insert are refused.
            Assert.IsFalse(config.CanEdit || config.CanInsert);
            Assert.IsTrue(config.CanView);
        }

        [TestMethod]
        public void TokenDefaultSelectsTheUsersEventsAndAFilterOverridesIt()
        {
            // LogIn returns the session. The user's id is read first, and the admin login then
            // replaces that session for the queries below.
            var user = Session.LogIn("user").UserSecurity.UserId;
            Session.LogIn("admin");

            // With "UserId" as the token default and an empty filter, only the logged-in admin's
            // event (-1) is returned. Passing the other user's id as the filter overrides the
            // default and returns that user's event (-2).
            Assert.AreEqual("-1", May("UserId", "", "UserId").Single().Id[0]);
            Assert.AreEqual("-2", May("UserId", user, "UserId").Single().Id[0]);
        }
    }
}
