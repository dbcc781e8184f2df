using System;
using System.IO;
using Xunit;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// Help: EvroRix's Help button and TrueBOE's open the page that ApplicationInfo.GetHelpUrl
    /// gives for their topic, in the language folder beside the program.
    /// </summary>
    [Collection("TruePlanning registry")]
    public class HelpPageTests
    {
        [Theory]
        [InlineData(typeof(global::EvroRix.HelpForm), "Findings", "Save To Database")]
        [InlineData(typeof(global::TrueBOE.Model.NameDefinition), "TrueBOE", "ProPricer")]
        public void HelpPageOfTheProgramsTopicIsBesideIt(Type program, string topic, string menu)
        {
            string url = new AldaVio.ApplicationInfo(program.Assembly).GetHelpUrl(topic);

            Assert.Contains(menu, File.ReadAllText(url));
        }
    }
}
