/*
 * xUnit tests that pin the output of Format.FormatString and Format.FormatHeaderFooterString for
 * numbers, sections, colours, dates, Japanese eras, literals and header and footer fields. Number
 * feeds in a numeric value with a '\x01' mark and strips the one-character mark from the result,
 * so expectations compare plain text. Tests that also check the colour or the date flag call
 * FormatString directly and read its ref arguments.
 */
using JalvoRia.ExcelCreator;
using Xunit;

namespace JalvoRia.ExcelCreator.Tests
{
    public class FormatTests
    {
        // As XlsxCore.FormatCellData passes a number ('\x01' and its text) and drops the alignment mark of the result.
        private static string Number(double value, string format, int formatNo = 0)
        {
            int color = 0;
            bool isDateTime = false;
            // The first argument is the mark followed by the value's default text, for example
            // "\x01-5" for -5.
            return Unmark(Format.FormatString("\x01" + value, value, format, formatNo, ref color, ref isDateTime, false));
        }

        private static string Unmark(string text)
        {
            // Only a leading character at or below '\x02' is treated as a mark; empty text, or
            // text starting with anything else, is returned as it is.
            return text.Length > 0 && text[0] <= '\x02' ? text.Substring(1) : text;
        }

        [Fact]
        public void FormatStringAppliesNumberFormat()
        {
            Assert.Equal("1,234.50", Number(1234.5, "#,##0.00"));
        }

        [Fact]
        public void FormatHeaderFooterStringSplitsRunsAndFillsFields()
        {
            string source = "&L&\"Arial,太字\"&12Page &P of &N&C&A&R&UX";

            // The arguments after the source are the section (0 left, 1 centre, 2 right), page 3,
            // page count 10 and the sheet name, as the expected texts show.
            TextInfo[] left = Format.FormatHeaderFooterString(source, 0, 3, 10, "Sheet1");
            TextInfo[] center = Format.FormatHeaderFooterString(source, 1, 3, 10, "Sheet1");
            TextInfo[] right = Format.FormatHeaderFooterString(source, 2, 3, 10, "Sheet1");

            Assert.Single(left);
            // &P and &N expand to 3 and 10, and the font and &12 codes become the font name, size
            // 12 and style 1 of that single run.
            Assert.Equal("Page 3 of 10", left[0].text);
            Assert.Equal("Arial", left[0].fontName);
            Assert.Equal(12, left[0].fontPoint);
            Assert.Equal(1, left[0].fontStyle);
            Assert.Equal("Sheet1", center[0].text);
            Assert.Equal("X", right[0].text);
            Assert.Equal(1, right[0].fontULine);
            // Asking for a section the source never opens returns null rather than an empty array.
            Assert.Null(Format.FormatHeaderFooterString("&CAbc", 0, 1, 1, "S"));
        }

        [Theory]
        [InlineData("P5", "&CP&P+2")]
        [InlineData("P1", "&CP&P-2")]
        [InlineData("a&b", "&Ca&&b")]
        public void HeaderFooterPageOffsetAndEscapedAmpersand(string expected, string source)
        {
            Assert.Equal(expected, Format.FormatHeaderFooterString(source, 1, 3, 10, "S")[0].text);
        }

        [Theory]
        [InlineData("2.0", 2)]
        [InlineData("-2.0", -2)]
        [InlineData("zero", 0)]
        public void SectionsForPositiveNegativeAndZero(string expected, double value)
        {
            // The negative section supplies its own minus sign, so -2 prints as -2.0, and the
            // third section applies to zero.
            Assert.Equal(expected, Number(value, "0.0;-0.0;\"zero\""));
        }

        [Fact]
        public void NegativeSectionSetsItsColor()
        {
            int color = 0;
            bool isDateTime = false;
            string text = Format.FormatString("\x01-5", -5, "0;[Red](0)", 0, ref color, ref isDateTime, false);
            // The mark stays at the front of the result, the parentheses come from the section,
            // and [Red] sets color to 10.
            Assert.Equal("\x01(5)", text);
            Assert.Equal(10, color);
        }

        [Theory]
        [InlineData("big", 12)]
        [InlineData("small", 3)]
        public void ConditionalSections(string expected, double value)
        {
            // 12 meets [>10] and 3 falls to [<=10].
            Assert.Equal(expected, Number(value, "[>10]\"big\";[<=10]\"small\""));
        }

        [Theory]
        [InlineData("2023/03/15 12:00", 45000.5, "yyyy/mm/dd hh:mm", 0)]
        [InlineData("6:00 PM", 0.75, "h:mm AM/PM", 0)]
        [InlineData("36:00", 1.5, "[h]:mm", 0)]
        [InlineData("Wednesday Mar", 45000, "dddd mmm", 0)]
        [InlineData("2023/3/15", 45000, "", 14)]
        [InlineData("2023年3月15日", 45000, "", 31)]
        public void DatesAndTimes(string expected, double serial, string format, int formatNo)
        {
            int color = 0;
            bool isDateTime = false;
            string text = Format.FormatString("\x01" + serial, serial, format, formatNo, ref color, ref isDateTime, false);
            Assert.Equal(expected, Unmark(text));
            // Every case must set isDateTime, including built-in formats 14 and 31, which are
            // chosen with an empty format string.
            Assert.True(isDateTime);
        }

        [Theory]
        [InlineData("M33.1.1", 1, "ge.m.d")]
        [InlineData("T2", 5000, "ge")]
        [InlineData("昭29", 20000, "gge")]
        [InlineData("昭和62年8月11日", 32000, "ggge\"年\"m\"月\"d\"日\"")]
        [InlineData("H29.9.22", 43000, "ge.m.d")]
        [InlineData("令和5年3月15日", 45000, "ggge\"年\"m\"月\"d\"日\"")]
        public void JapaneseEraCodes(string expected, double serial, string format)
        {
            // g, gg and ggg widen the era from a letter to one kanji to the full name, and e is
            // the year within that era.
            Assert.Equal(expected, Number(serial, format));
        }

        [Theory]
        [InlineData("#5#", 5, "\\#0\\#")]
        [InlineData("JPY1235", 1234.5, "\"JPY\"0")]
        [InlineData("$1,235", 1234.5, "\\$#,##0")]
        [InlineData("1,235", 1234567, "#,##0,")]
        [InlineData("\\-1,235", -1234.5, "")]
        public void LiteralAndEscapedCharacters(string expected, double value, string format)
        {
            // An empty format selects built-in format 6; the trailing comma in #,##0, divides by
            // 1000, so 1234567 shows 1,235.
            Assert.Equal(expected, Number(value, format, format.Length == 0 ? 6 : 0));
        }

        [Fact]
        public void TextSectionAppendsLiteral()
        {
            int color = 0;
            bool isDateTime = false;
            // Text input carries no mark, and @ stands for the text itself, with the quoted
            // literal appended.
            Assert.Equal("abc様", Unmark(Format.FormatString("abc", 0, "@\"様\"", 0, ref color, ref isDateTime, false)));
        }
    }
}
