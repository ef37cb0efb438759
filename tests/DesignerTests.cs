/*
 * Drives Edit's layout, property and dependency writes on the test objects and reads each result
 * back through GetEditConfig, GetProcessParamsConfig, GetReportParamsConfig or List.LoadFilters.
 * The first argument of the layout calls picks which configuration is written: "eo" for the object
 * form read by GetEditConfig, "ppc" for GetProcessParamsConfig and "rpc" for
 * GetReportParamsConfig. Each test logs in as admin first.
 */
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Objects.Settings;
using OBRIVIA.UI;

namespace OBRIVIA.Tests
{
    /// <summary>The form designer's writes (OBRIVIA.UI Edit, db/77_designer.sql) on the rows of tests/test_data.sql made for them.</summary>
    [TestClass]
    public class DesignerTests
    {
        [TestMethod]
        public void TheDesignerLaysOutAnObjectsProcesssAndReportsForm()
        {
            Session.LogIn("admin");

            // Name is placed at column 3, row 1, six wide and two high. Notes goes to row 3 across
            // all twelve columns.
            Assert.IsTrue(Edit.ResizeProperties("eo", new[] { new Edit.PropertyResize { Name = "sysTestDesign", PropertyName = "Name", PositionX = 3, PositionY = 1, Width = 6, Height = 2 },
                new Edit.PropertyResize { Name = "sysTestDesign", PropertyName = "Notes", PositionX = 0, PositionY = 3, Width = 12, Height = 1 } }));
            // A separator at row 1 pushes later rows down by one, so Name moves from row 1 to row
            // 2 and Notes from row 3 to row 4.
            Assert.IsTrue(Edit.InsertSeparator("eo", "sysTestDesign", "Name", 1));
            // The placeholder lands on row 4, just below Name's rows 2 and 3, and pushes Notes
            // from row 4 to row 5. DesignId at row 0 stays put.
            Assert.IsTrue(Edit.InsertPlaceHolder("eo", "sysTestDesign", "Name", 0));
            var form = Edit.GetEditConfig("sysTestDesign").Properties;
            Assert.AreEqual("3 2 6 2", string.Join(" ", form["Name"].PositionX, form["Name"].PositionY, form["Name"].Width, form["Name"].Height), "below the separator");
            Assert.AreEqual("separator", form.Values.Single(p => p.PositionY == 1).ControlType);
            Assert.AreEqual("placeholder", form.Values.Single(p => p.PositionY == 4).ControlType, "on the row after the property's two");
            Assert.AreEqual(5, form["Notes"].PositionY);
            Assert.AreEqual(0, form["DesignId"].PositionY);

            Assert.IsTrue(Edit.ResizeProperties("ppc", new[] { new Edit.PropertyResize { Name = "sysTestDesignRun", PropertyName = "First", PositionX = 0, PositionY = 0, Width = 12, Height = 1 } }));
            // The separator has no procedure parameter behind it, so it reads back as detached
            // from the database.
            Assert.IsTrue(Edit.InsertSeparator("ppc", "sysTestDesignRun", "Second", 1));
            var process = Edit.GetProcessParamsConfig("sysTestDesignRun").Properties;
            Assert.AreEqual(12, process["First"].Width);
            Assert.AreEqual(2, process["Second"].PositionY);
            Assert.IsTrue(process.Values.Single(p => p.ControlType == "separator").DetachedFromDB, "no parameter of the procedure");

            Assert.IsTrue(Edit.InsertPlaceHolder("rpc", "sysTestDesignSheet", "From", 0));
            Assert.IsTrue(Edit.ResizeProperties("rpc", new[] { new Edit.PropertyResize { Name = "sysTestDesignSheet", PropertyName = "To", PositionX = 6, PositionY = 2, Width = 6, Height = 1 } }));
            var report = Edit.GetReportParamsConfig("sysTestDesignSheet").Properties;
            Assert.AreEqual(1, report.Values.Single(p => p.ControlType == "placeholder").PositionY);
            Assert.AreEqual(6, report["To"].PositionX);

            // An unknown property name fails with a localized message that names both the object
            // and the property.
            var missing = Assert.ThrowsException<Exceptions.LocalizedException>(() => Edit.InsertSeparator("eo", "sysTestDesign", "Nope", 1));
            StringAssert.Contains(missing.Message, "sysTestDesign has no property Nope");
        }

        [TestMethod]
        public void TheDesignerAddsProperties()
        {
            Session.LogIn("admin");

            // A detached property gets the given label, a width of 4, and the first row below the
            // lowest bottom edge of the other properties.
            Assert.IsTrue(Edit.AddNewDetachedProperty("sysTestDesign", "Total", "Grand total"));
            var form = Edit.GetEditConfig("sysTestDesign").Properties;
            var total = form["Total"];
            Assert.AreEqual("Grand total 4", total.Label + " " + total.Width);
            Assert.IsTrue(total.DetachedFromDB);
            Assert.AreEqual(form.Values.Where(p => p != total).Max(p => p.PositionY + p.Height), total.PositionY, "below the others");

            // AddNewFields adds a real column from the Decimal182 template. The property gets a
            // definition and lands on the row after Total.
            Assert.IsTrue(Edit.AddNewFields("sysTestDesign", "Amount", (int)Edit.EFieldTypeTemplate.Decimal182));
            var amount = Edit.GetEditConfig("sysTestDesign").Properties["Amount"];
            Assert.IsTrue(amount.HasDefinition, "the new column's definition");
            Assert.AreEqual("Amount " + (total.PositionY + 1), amount.Label + " " + amount.PositionY);
            // The added column is not offered again by GetNewProperties.
            CollectionAssert.DoesNotContain(Edit.GetNewProperties("sysTestDesign"), "amount");
            // sysTestDesigns is a different object. Its amount property is keyed by the column's
            // own lowercase name, while the label Amount comes from the definition.
            Assert.IsTrue(Edit.AddNewProperties("sysTestDesigns", new[] { "amount" }));
            Assert.AreEqual("Amount", Edit.GetEditConfig("sysTestDesigns").Properties["amount"].Label, "the row's definition, the column named as the table names it");
        }

        [TestMethod]
        public void TheDesignerSavesAndRemovesDependencies()
        {
            Session.LogIn("admin");

            // Only the active dependency is kept, and the inactive DesignId entry is dropped. The
            // saved one defaults to DataConnectionString.
            var notes = new[] { new Edit.DependencyHelper { DependingPropertyName = "Notes", Active = true, VisibleValues = "a|b" }, new Edit.DependencyHelper { DependingPropertyName = "DesignId", Active = false } };
            Assert.IsTrue(Edit.SaveDependenciesConfig("sysTestDesign", null, null, "Name", notes));
            var saved = Edit.GetEditConfig("sysTestDesign").Properties["Name"].DependingProperties.Cast<ObjectDependantProperty>().Single();
            Assert.AreEqual("Notes a|b DataConnectionString", string.Join(" ", saved.DependantPropertyName, saved.VisibleValues, saved.ConnStringId), "the active one, on the default connection");
            // A null list removes the property's dependencies.
            Assert.IsTrue(Edit.SaveDependenciesConfig("sysTestDesign", null, null, "Name", null));
            Assert.AreEqual(0, Edit.GetEditConfig("sysTestDesign").Properties["Name"].DependingProperties.Count);

            var second = new[] { new Edit.DependencyHelper { DependingPropertyName = "Second", Active = true, SQLEnabled = "select 1" } };
            // The three name slots select object, process or report. This call sets the process
            // slot, and the next one sets the report slot.
            Assert.IsTrue(Edit.SaveDependenciesConfig(null, "sysTestDesignRun", null, "First", second));
            Assert.AreEqual("Second", ((ObjectDependantProperty)Edit.GetProcessParamsConfig("sysTestDesignRun").Properties["First"].DependingProperties[0]).DependantPropertyName);
            var to = new[] { new Edit.DependencyHelper { DependingPropertyName = "To", Active = true, SQLValue = "select '{From}'" } };
            Assert.IsTrue(Edit.SaveDependenciesConfig(null, null, "sysTestDesignSheet", "From", to));
            Assert.AreEqual("select '{From}'", ((ObjectDependantProperty)Edit.GetReportParamsConfig("sysTestDesignSheet").Properties["From"].DependingProperties[0]).SQLValue);

            // Key of a saved search for sysTestDesign, used to find its filters through
            // List.LoadFilters.
            const string search = "7e570000-0000-4000-8000-000000000003";
            var filter = new[] { new Edit.DependencyFilterHelper { DependingPropertyName = "Notes", SQLComboFilter = "Notes like '{Name}%'", Active = true } };
            Assert.IsTrue(Edit.SaveFilterDependenciesConfig(search, "sysTestDesign", "Name", filter));
            var depending = List.LoadFilters("sysTestDesign")[search].Properties["Name"].DependingFilterProperties.Single();
            Assert.AreEqual("sysTestDesign Notes Notes like '{Name}%'", string.Join(" ", depending.DependantObjectName, depending.DependantPropertyName, depending.SQLComboFilter));
            // A null filter list clears the filter dependency again.
            Assert.IsTrue(Edit.SaveFilterDependenciesConfig(search, "sysTestDesign", "Name", null));
            Assert.AreEqual(0, List.LoadFilters("sysTestDesign")[search].Properties["Name"].DependingFilterProperties.Count);
        }
    }
}
