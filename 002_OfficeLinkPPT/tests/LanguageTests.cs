/*
 * Checks the script language end to end. Exec starts a fresh presentation, opens the test
 * workbook, parses the script and runs it only when parsing succeeded. It returns the active
 * sheet's A1, then the debug window's lines joined by ';'. Because A1 starts as 7, a result of
 * '7|' shows that the script stopped before its assignment to A1.
 */
using System.IO;
using OfficeLinkVB;
using Xunit;

namespace OfficeLinkPPT.Tests
{
    /// <summary>The rules that scripts rest on, run through OLyacc as Run runs each script.</summary>
    public class LanguageTests
    {
        /// <summary>Runs the script on the given slide with the test workbook open; gives cell A1 of the active sheet, then the debug window's lines.</summary>
        static string Exec(string script, string slide = "<Slide/>")
        {
            Host.Start(slide);
            new MyCSLib().Debug.OpenWindow();
            new MyExcel().Open(Host.Book, false);
            OLyacc yacc = new OLyacc();
            yacc.yyopentext(new StringReader(script));
            if (yacc.yyparse() == 0) yacc.yyexecute(false);
            yacc.yyclose();
            // A1 is read before yyclose_office, which calls CloseOffice.
            string a1 = new MyExcel().Range("A1").Text.ToString();
            yacc.yyclose_office();
            return a1 + "|" + Host.Debug.Replace("\r\n", ";");
        }

        /// <summary>
        /// Worked values: 1 + 2*3 - 8/4 = 1+6-2 = 5. '6 &amp; 3 | 8' is (6&amp;3)|8 = 2|8 = 10,
        /// because &amp; binds tighter than |, and 6 ^ 3 = 5. '!0 + !5' is 1+0. In '"n" + 1 + 2'
        /// the string absorbs each number from left to right. B3's '1,234' reads as 1234, and C1's
        /// text 'B3' is appended to it.
        /// </summary>
        [Theory]
        [InlineData("1 + 2 * 3 - 8 / 4", "5")]
        [InlineData("(1 + 2) * 3", "9")]
        [InlineData("10 - 4 - 3", "3")]
        [InlineData("-2 * 3 + 0.5", "-5.5")]
        [InlineData("\"n\" + 1 + 2", "n12")]
        [InlineData("1 + 2 == 3", "True")]
        [InlineData("(1 < 2) == (2 < 3)", "True")]
        [InlineData("\"a\" != \"b\"", "True")]
        [InlineData("1 < 2 && 2 <= 1", "False")]
        [InlineData("2 > 3 || 3 >= 3", "True")]
        [InlineData("6 & 3 | 8", "10")]
        [InlineData("6 ^ 3", "5")]
        [InlineData("!(1 == 2) && 1 < 2", "True")]
        [InlineData("!0 + !5", "1")]
        [InlineData("@\"B3\" + @\"c1\"", "1234B3")]
        public void OperatorsFollowTheirPrecedence(string expr, string value)
        {
            Assert.Equal(value + "|", Exec("@\"A1\" = " + expr + ";"));
        }

        [Fact]
        public void IfElseAndWhile()
        {
            Assert.Equal("no|", Exec("if (1 > 2) @\"A1\" = \"yes\"; else @\"A1\" = \"no\";"));
            Assert.Equal("7|", Exec("if (1 > 2) @\"A1\" = \"yes\";"));
            Assert.Equal("10|", Exec("i = 0; s = 0;\nwhile (i < 4) { i = i + 1; s = s + i; }\n@\"A1\" = s;"));
            // A number serves as a condition: the loop runs while n is nonzero, so n ends at 0 and
            // !n is true; the second if's condition is false, so A1 keeps 'and'.
            Assert.Equal("and|", Exec("n = 3; while (n) n = n - 1;\nif (!n && 1 < 2) @\"A1\" = \"and\";\nif (0 || 2 < 1) @\"A1\" = \"or\";"));
        }

        [Fact]
        public void OperatorsLeaveTheirOperandsAsTheyWere()
        {
            // Negating or copying a variable leaves the source unchanged: x is still 5 after y =
            // -x.
            Assert.Equal("5,-5|", Exec("x = 5; y = -x; @\"A1\" = x + \",\" + y;"));
            Assert.Equal("-3|", Exec("i = 0; s = 0;\nwhile (i < 3) { s = s + -1; i = i + 1; }\n@\"A1\" = s;"));
            Assert.Equal("2468|", Exec("i = 0;\nwhile (i < 2) { @\"A1\" = @\"B3\" * 2; i = i + 1; }"));
            Assert.Equal("63.5|", Exec("x = 62.5; y = x; x = 0; @\"A1\" = y + 1;"));
            Assert.Equal("B3 1234 0|", Exec("a = \"B3\"; v = @a; b = !0; n = !b; @\"A1\" = a + \" \" + v + \" \" + n;"));
        }

        [Fact]
        public void TypeErrorsStopTheScript()
        {
            // Each error is reported with the operator or address that failed, and the following
            // assignment to A1 does not run.
            Assert.Equal("7|Type error (-);", Exec("x = \"a\" - 1;\n@\"A1\" = 1;"));
            Assert.Equal("7|Divide by zero (/);", Exec("x = 1 / 0;\n@\"A1\" = 1;"));
            Assert.Equal("7|Type error (@);", Exec("@\"A1\" = @5;"));
            Assert.Equal("7|Type error (=);", Exec("@\"A1\" = never;"));
            Assert.Equal("7|Type error (+);", Exec("x = never + \"a\";\n@\"A1\" = 1;"));
            Assert.Equal("7|Type error (==);", Exec("s = \"x\"; if (s == never) @\"A1\" = 1;"));
            Assert.Equal("7|Type error (!=);", Exec("x = \"a\" != never;\n@\"A1\" = 1;"));
            Assert.Equal("7|Range error (ZZ);", Exec("@\"ZZ\" = 1;"));
        }

        [Fact]
        public void ASyntaxErrorNamesItsLineAndNothingRuns()
        {
            Assert.Equal("7|Syntax error (line 3);", Exec("@\"A1\" = 1;\n// note\nx = (1 + ;"));
            Assert.Equal("7|Syntax error (line 1);", Exec("@\"A1\" = \"open;"));
        }

        [Fact]
        public void SelectSheetReportsAMissingSheet()
        {
            // 'Nope' is reported and the script goes on; SelectSheet(2) then picks the second
            // sheet, whose A1 is 'two'.
            Assert.Equal("two|Sheet not found. (Nope);", Exec("SelectSheet(\"Nope\");\nSelectSheet(2);"));
        }

        [Fact]
        public void ReplaceNeedsNoWorkbook()
        {
            // The final OpenExcel reopens the workbook so that Exec can still read A1.
            Exec("CloseExcel();\nReplace(\"{n}\", \"x\");\nOpenExcel(\"" + Host.Book + "\");",
                "<Slide><Shape Name='T' Left='0' Top='0' Width='10' Height='10'>one {n}</Shape></Slide>");
            Assert.Equal("one x", Host.Text("T"));
        }
    }
}
