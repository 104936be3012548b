/*
 * Tests for the in-memory checks of the post-harvest data manager. They compare a unit's
 * comma-separated hardgood codes with a work group's code list, and they validate sort columns,
 * sort directions and filter lists before any query runs. Every manager is built with a local
 * connection string, and the tests pass only because none of these calls opens it.
 */
using JalriNo.PostHarvest.DataAccess;
using Xunit;

namespace JalriNo.Controllers.Tests
{
    public class PostHarvestTests
    {
        [Fact]
        public void HardgoodCompositionMatchesOnlyTheSameCodes()
        {
            // Unit tracking matches a unit's sleeves/non-sleeves against the work group's lists; this never opens the connection.
            var manager = new DBManagerPostHarvest("Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            // Order, spaces and a trailing comma don't matter: 15,12, matches 12 and 15.
            Assert.True(manager.hardgoodSleevesHaveEqualComposition("15,12,", new[] { "12", "15" }));
            // An empty entry in the work group's list is ignored here, so 12 matches {12, ""}.
            Assert.True(manager.hardgoodSleevesHaveEqualComposition("12", new[] { "12", "" }));
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12,16", new[] { "12", "15" }));
            // The extra code 20 breaks the match for non-sleeves too.
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12,15,20", new[] { "12", "15" }));
            Assert.True(manager.hardgoodNonSleevesHaveEqualComposition(" 7 , 9", new[] { "9", "7" }));
        }

        [Fact]
        public void HardgoodCompositionCountsEachCodeAsOftenAsTheWorkGroupLists()
        {
            var manager = new DBManagerPostHarvest("Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            // A work group without sleeves ("" becomes two empty entries) against an order with one.
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12", new[] { "", "" }));
            // Counts matter: 12 listed twice does not match 12 and 15 listed once each.
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12,12", new[] { "12", "15" }));
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12", new[] { "", "" }));
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12,12", new[] { "12", "15" }));
        }

        [Fact]
        public void InventoryQueriesRejectBadSortColumnsAndListsBeforeConnecting()
        {
            var manager = new DBManagerPostHarvest("Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            // A sort column with extra text after a semicolon, or a direction other than a bare
            // ASC or DESC, throws ArgumentException.
            Assert.Throws<System.ArgumentException>(() => manager.GetFarmHarvestReceptionsDataTable("01/02/2020", "Name; x", "ASC"));
            Assert.Throws<System.ArgumentException>(() => manager.GetFarmHarvestReceptionsDataTable("01/02/2020", "Variety", "DESC; x"));
            // -1 and plain names pass. A filter list such as 1) OR (1=1 is refused, as is a
            // select-column list containing a semicolon.
            Assert.Throws<System.ArgumentException>(() => manager.GetPostHarvestInventoryDataTable("-1", "", "", "-1", "1) OR (1=1", "-1", "-1", "-1",
                "FlowerType", "FlowerType, COUNT(*) AS Boxes", "FlowerType", "ASC"));
            Assert.Throws<System.ArgumentException>(() => manager.GetPostHarvestInventoryDataTable("-1", "", "", "-1", "-1", "-1", "-1", "-1",
                "FlowerType", "FlowerType; x", "FlowerType", "ASC"));
            // The same check covers the box inventory queries, whatever argument position holds
            // the bad list.
            Assert.Throws<System.ArgumentException>(() => manager.GetBoxInFlowersInventory("-1", "'QB'", "1) OR (1=1", "-1", "-1"));
            Assert.Throws<System.ArgumentException>(() => manager.GetBoxOutFlowersInventory("2", "-1", "-1", "-1", "1) OR (1=1"));
        }

        [Fact]
        public void EmployeeRolesCodeRejectsABadRoleTypeBeforeConnecting()
        {
            var manager = new DBManagerPostHarvest("Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            // The role type must be numeric, so 3a throws before any connection is made.
            Assert.Throws<System.ArgumentException>(() => manager.GetEmployeeRolesCode("3a"));
        }
    }
}
