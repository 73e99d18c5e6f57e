/*
 * Checks CommandLineParser by giving it argument arrays and reading back the chosen Action and the
 * Options dictionary, whose keys are CommandOptions values cast to int.
 */
using PerfMonAgent.Command;
using Xunit;

namespace PerfMonAgent.Tests
{
    public class CommandLineParserTests
    {
        static CommandLineParser Parse(bool expected, params string[] args)
        {
            var parser = new CommandLineParser();
            // The parser gets a full argv, so the executable's name goes in slot 0 before the
            // switches. With no switches, the array holds only that name.
            var all = new string[args.Length + 1];
            all[0] = "AcPerfMonAgent.exe";
            args.CopyTo(all, 1);
            // Asserting here makes every call also check Parse's return value, so the tests only
            // read Action and Options afterwards.
            Assert.Equal(expected, parser.Parse(all));
            return parser;
        }

        [Fact]
        public void EachSwitchSetsItsModeAndOptions()
        {
            // With no switches the action is kUsage. /STOP and /UserId show that switch names
            // match in any letter case.
            Assert.Equal(CommandAction.kUsage, Parse(true).Action);
            Assert.Equal(CommandAction.kStop, Parse(true, "/STOP", "/pid=12").Action);
            Assert.Equal(CommandAction.kMonitor, Parse(true, "/monitor").Action);
            // /file=C:\a=b shows that only the first '=' splits name from value. /pid is stored as
            // the int 42, and /donotsend and /trace, which have no value, are stored as true.
            var start = Parse(true, "/start", "/UserId=Ann", "/pid=42", "/platform=x64", "/file=C:\\a=b", "/donotsend", "/trace");
            Assert.Equal(CommandAction.kStart, start.Action);
            Assert.Equal("Ann", start.Options[(int)CommandOptions.kUserId]);
            Assert.Equal(42, start.Options[(int)CommandOptions.kProcessId]);
            Assert.Equal("C:\\a=b", start.Options[(int)CommandOptions.kFile]);
            Assert.Equal(true, start.Options[(int)CommandOptions.kDoNotSend]);
            Assert.Equal(true, start.Options[(int)CommandOptions.kTrace]);
        }

        [Fact]
        public void UpgradeReplacesAModeButASecondModeFails()
        {
            // /upgrade after /start gives kUpgrade and Parse still succeeds. A second mode switch,
            // whether different or repeated, makes Parse return false.
            Assert.Equal(CommandAction.kUpgrade, Parse(true, "/start", "/upgrade").Action);
            Parse(false, "/start", "/monitor");
            Parse(false, "/stop", "/stop");
        }

        [Fact]
        public void BadArgumentsFailAsUsage()
        {
            // A failed parse leaves Action at kUsage, whether the cause is a /pid value that is
            // not a number or an unknown switch.
            Assert.Equal(CommandAction.kUsage, Parse(false, "/stop", "/pid=abc").Action);
            Assert.Equal(CommandAction.kUsage, Parse(false, "/start", "/bogus").Action);
        }
    }
}
