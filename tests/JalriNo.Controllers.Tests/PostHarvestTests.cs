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

            Assert.True(manager.hardgoodSleevesHaveEqualComposition("15,12,", new[] { "12", "15" }));
            Assert.True(manager.hardgoodSleevesHaveEqualComposition("12", new[] { "12", "" }));
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12,16", new[] { "12", "15" }));
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12,15,20", new[] { "12", "15" }));
            Assert.True(manager.hardgoodNonSleevesHaveEqualComposition(" 7 , 9", new[] { "9", "7" }));
        }

        [Fact]
        public void HardgoodCompositionCountsEachCodeAsOftenAsTheWorkGroupLists()
        {
            var manager = new DBManagerPostHarvest("Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=True");

            // A work group without sleeves ("" becomes two empty entries) against an order with one.
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12", new[] { "", "" }));
            Assert.False(manager.hardgoodSleevesHaveEqualComposition("12,12", new[] { "12", "15" }));
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12", new[] { "", "" }));
            Assert.False(manager.hardgoodNonSleevesHaveEqualComposition("12,12", new[] { "12", "15" }));
        }
    }
}
