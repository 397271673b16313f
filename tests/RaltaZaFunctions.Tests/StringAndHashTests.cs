/*
 * Checks the string helpers and SimpleHash through fixed examples, each assertion giving an input
 * and the result the library is expected to return.
 */
using System;
using System.Data;
using RaltaZa.Functions.Utilities;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    public class StringAndHashTests
    {
        [Fact]
        public void StringHelpersWashTextAsTheQueriesNeed()
        {
            Assert.Equal("Hei paa deg", StringManipulation.StripNewlinesAndApostrophes(" Hei p'aa\n deg\0"));
            // Only the two numbers around the separator survive, with spaces removed; text without
            // such numbers gives "".
            Assert.Equal("120/80", StringManipulation.strWashBP("BT 120 / 80 sittende", "/"));
            Assert.Equal("", StringManipulation.strWashBP("BT ikke malt", "/"));
            Assert.Equal("J459", StringManipulation.WashICD10(" J45.9 "));
            // The decimal comma becomes a point.
            Assert.Equal("3.5", StringManipulation.GetRegexValueWithoutLogging("Dose 3,5 mg"));
            Assert.Equal("text", StringManipulation.StripTags("<b>te<br/>xt</b>"));
            Assert.False(StringManipulation.ValidSQLDateTime(DateTime.MinValue));
            Assert.True(StringManipulation.ValidSQLDateTime(new DateTime(2020, 1, 1)));
            // 6 January 2020 is a Monday and 17 January is a Friday, so two full working weeks
            // give 10, counting both ends.
            Assert.Equal(10, StringManipulation.Weekdays(new DateTime(2020, 1, 6), new DateTime(2020, 1, 17)));
        }

        [Fact]
        public void OperatorIdsAndInitialsLookUpBothWays()
        {
            DataTable users = new DataTable();
            users.Columns.Add("USER_ID");
            users.Columns.Add("USER_INITIALS");
            users.Rows.Add("12", "PH");
            // A filter-like text naming an ID in the table gives its initials, while a bare ID
            // with no matching row comes back unchanged.
            Assert.Equal("PH", StringManipulation.OperatorIDtoInit("CareProviderID = '12'", users));
            Assert.Equal("99", StringManipulation.OperatorIDtoInit("99", users));
            Assert.Equal("12", StringManipulation.InitToOperatorID("PH", users));
            // Unknown initials give an empty string rather than an exception.
            Assert.Equal("", StringManipulation.InitToOperatorID("XX", users));
        }

        [Fact]
        public void AtcCodesComeFromTheBuiltInListAndTheFestFile()
        {
            string[] list = StringManipulation.BuildATCodeArray();
            Assert.Equal("N06BA09", StringManipulation.GetATCcodeFromMedicationName("STRATTERA", list));
            Assert.Equal("", StringManipulation.GetATCcodeFromMedicationName("Ukjent", list));
            Assert.Equal("", StringManipulation.GetATCcodeFromFEST("metformin", StringManipulation.BuildATCdictionary()));
        }

        [Fact]
        public void SaltedHashVerifiesOnlyTheSameText()
        {
            string hash = SimpleHash.ComputeHash("hemmelig", "SHA256", null);
            Assert.True(SimpleHash.VerifyHash("hemmelig", "SHA256", hash));
            Assert.False(SimpleHash.VerifyHash("Hemmelig", "SHA256", hash));
            // Two hashes of the same text differ, so hashes must be checked through VerifyHash and
            // not by comparing strings.
            Assert.NotEqual(hash, SimpleHash.ComputeHash("hemmelig", "SHA256", null));
            Assert.True(SimpleHash.VerifyHash("hemmelig", "MD5", SimpleHash.ComputeHash("hemmelig", "MD5", null)));
        }
    }
}
