using System;
using System.IO;
using Xunit;

namespace LicenseTool.Tests
{
    public class LicenseToolTests
    {
        // Runs LicenseTool's Main and returns what it wrote to standard output and standard error.
        private static (string Out, string Error) Run(params string[] args)
        {
            var main = System.Reflection.Assembly.Load("LicenseTool").GetType("LicenseTool.Program").GetMethod("Main");
            var output = new StringWriter();
            var error = new StringWriter();
            var (oldOut, oldError) = (Console.Out, Console.Error);
            Console.SetOut(output);
            Console.SetError(error);
            try { main.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(oldOut); Console.SetError(oldError); }
            return (output.ToString(), error.ToString());
        }

        [Fact]
        public void WithoutArgumentsTheUsageGoesToStandardError()
        {
            var (output, error) = Run();
            Assert.Equal("", output);
            Assert.NotEqual("", error.Trim());
        }

        [Fact]
        public void UnknownCommandGetsItsOwnMessage()
        {
            var usage = Run().Error;
            var (output, error) = Run("BelneRex", "no-such-command");
            Assert.Equal("", output);
            Assert.NotEqual("", error.Trim());
            Assert.NotEqual(usage, error);
        }
    }
}
