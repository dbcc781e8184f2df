/*
 * Builds one capability, "Tracking", with a single C# language line, the SRR worksheet-set inputs,
 * and one Design activity whose Engineer resource carries an hours value. It passes them all to
 * the TP2016SR1 bridge's CreateTPProjectForCap with an SrrCalibrationEngine. The result maps each
 * capability name to its calibration attempts. The test checks the attempts, the value written
 * back to the language, and the two project files left in the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalmeBexApiBL;
using TPDomain;
using Xunit;

namespace Program.Tests.TruePlanning
{
    /// <summary>
    /// Jobs of CalmeBexApiBL (027) behind the lines that Mono cannot pass (the 16.2 application
    /// made from its CLSID, Ole32's message filter): the SRR calibration through the 16.1 bridge.
    /// </summary>
    public class CalmeBexApiBLTests
    {
        [Fact]
        public void SrrCalibrationRaisesComplexityTowardTheCapabilityHoursAndExportsBothProjects()
        {
            string dir = TPDataTests.TempDir();
            var cap = new Capability { Name = "Tracking" };
            // New, modified and unmodified code counts of 2000, 100 and 400 lines.
            cap.langs.Add(new ProgLang { Name = "Tracking", LanguageName = "C#", NewCode = 2000, ModifiedCode = 100, UnmodifiedCode = 400 });
            cap.CapAttributes.Add(new CapabilityAttribute("Release Number (Text)", "R1"));
            cap.CapAttributes.Add(new CapabilityAttribute("Percent of Total Build (Number)", 1.0));
            var caps = new SortedDictionary<string, Capability> { { "Tracking", cap } };
            var inputs = new SortedDictionary<string, SortedDictionary<string, object>>
            {
                { "Assembly", new SortedDictionary<string, object> { { "WorksheetSet Name", "SRR" }, { "Integration Complexity", "2" }, { "Development", "1.5" } } },
                { "Software Component", new SortedDictionary<string, object> { { "WorksheetSet Name", "SRR" } } },
            };
            var act = new SrrTPActivity { Name = "Design" };
            var res = new SrrTPResource { Name = "Engineer" };
            res.myRes.Add(new SrrResource());
            // A large hours target, so each attempt has to raise both its input and its hours from
            // where they started.
            res.myRes[0].myAttrs.Add(new SrrResourceAttribute { Key = "Hours", Value = 1000000.0 });
            act.myRes.Add(res);

            // caps goes by ref, so the calibrated input lands on the same ProgLang object that the
            // test holds in cap.
            var result = TPBridgeFactory.GetTPBridge("TP2016SR1").CreateTPProjectForCap(dir, "Srr", ref caps, inputs, new SrrCalibrationEngine(), new List<SrrTPActivity> { act });

            List<CalibrationAttemptData> attempts = result["Tracking"];
            // One attempt for the capability, then one for its language line, named with the
            // language added.
            Assert.Equal(new[] { "Tracking", "Tracking C#" }, attempts.Select(a => a.CostObjectName));
            Assert.All(attempts, a => Assert.True(a.EndInputValue > a.StartInputValue && a.EndHours > a.StartHours));
            // The language attempt's final input is the one stored back as CalibratedInput.
            Assert.Equal(attempts[1].EndInputValue, cap.langs[0].CalibratedInput);
            string[] files = Directory.GetFiles(dir, "*.tpprj").Select(Path.GetFileName).ToArray();
            Assert.Equal(2, files.Length);
            // Of the two exported projects, exactly one carries "_Calibrated_" in its name.
            Assert.Single(files, f => f.Contains("_Calibrated_"));
        }
    }
}
