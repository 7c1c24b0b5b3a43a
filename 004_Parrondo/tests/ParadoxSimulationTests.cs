/*
 * Loads the Parrondo assembly by name and invokes its non-public static Main through reflection,
 * capturing console output. It then checks the game played in each of the 10000 rounds, the final
 * capital and the verdict line.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

namespace Parrondo.Tests
{
    public class ParadoxSimulationTests
    {
        [Fact]
        public void MainPlaysTenThousandRoundsAndGivesTheVerdictOfItsCapital()
        {
            var main = Assembly.Load("Parrondo").GetType("Parrondo.ParadoxSimulation").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            var output = new StringWriter();
            var console = Console.Out;
            Console.SetOut(output);
            // The finally block restores the console even if Main throws, so later tests print
            // normally.
            try { main.Invoke(null, new object[] { new string[0] }); }
            finally { Console.SetOut(console); }

            var lines = output.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            var rounds = lines.Where(l => l.Contains(" Playing Game ")).ToList();
            Assert.Equal(10000, rounds.Count);
            for (int round = 0; round < rounds.Count; round++)
            {
                // Game A is expected when the round is a multiple of 4 or of 5, e.g. rounds 0, 4,
                // 5, 8 and 10. Every other round plays B.
                string game = round % 4 == 0 || round % 5 == 0 ? "A" : "B";
                Assert.StartsWith(round + " Playing Game " + game + ": ", rounds[round]);
            }

            int wins = rounds.Count(l => l.EndsWith("win"));
            int losses = rounds.Count(l => l.EndsWith("lose"));
            Assert.Equal(10000, wins + losses);
            // Each win adds one and each loss takes one from the starting 300, so 5020 wins and
            // 4980 losses give 340.
            int capital = 300 + wins - losses;
            Assert.Contains("Started with 300. Final capital = " + capital, lines);
            // Only a final capital above 300 counts as a demonstration; exactly 300 gives the "not
            // demonstrated" line.
            Assert.Contains(capital > 300
                ? "Two losing games have produced a winning game!"
                : "Parrondo's Paradox not demonstrated. Try again", lines);
        }
    }
}
