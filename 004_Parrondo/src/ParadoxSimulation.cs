/*
 * Simulates 10000 rounds of betting on one capital that starts at 300. Each round picks Game A or
 * Game B by its round number, prints the outcome and moves the capital by one, and the final
 * capital is then compared with 300.
 */
namespace Parrondo
{
    internal class ParadoxSimulation
    {
        private static void Main(string[] args)
        {
            double roll;
            int capital = 300;
            System.Random random = new System.Random();
            // Capital moves by exactly one per round, so after 10000 rounds it stays between -9700
            // and 10300 and cannot overflow an int.
            for (int round = 0; round < 10000; round++)
            {
                // One draw in [0, 1) per round serves whichever game is played.
                roll = random.NextDouble();
                // In each block of 20 rounds, eight play Game A (0, 4, 5, 8, 10, 12, 15, 16) and
                // twelve play Game B.
                if (round % 4 == 0 || round % 5 == 0)
                {
                    System.Console.Write(round + " Playing Game A: ");
                    if (roll < 0.495)
                    {
                        System.Console.WriteLine("  . . . . . . . . . . . . win");
                        capital++;
                    }
                    else
                    {
                        System.Console.WriteLine("  . . . . . . . . . . . . lose");
                        capital--;
                    }
                }
                else
                {
                    System.Console.Write(round + " Playing Game B: ");
                    // Capital 300 is divisible by 3, so round 1, the first Game B round, flips the
                    // bad coin; a negative multiple of 3 also gives remainder 0.
                    if (capital % 3 == 0)
                    {
                        System.Console.Write(" Flipping bad coin ");
                        if (roll < 0.095)
                        {
                            System.Console.WriteLine(" . . . win");
                            capital++;
                        }
                        else
                        {
                            System.Console.WriteLine(" . . . lose");
                            capital--;
                        }
                    }
                    else
                    {
                        System.Console.Write(" Flipping good coin");
                        if (roll < 0.745)
                        {
                            System.Console.WriteLine(" . . . win");
                            capital++;
                        }
                        else
                        {
                            System.Console.WriteLine(" . . . lose");
                            capital--;
                        }
                    }
                }
            }

            System.Console.WriteLine("\nStarted with 300. Final capital = " + capital);

            // A final capital of exactly 300 counts as not demonstrated.
            if (capital > 300)
                System.Console.WriteLine("Two losing games have produced a winning game!");
            else
                System.Console.WriteLine("Parrondo's Paradox not demonstrated. Try again");

            System.Console.WriteLine("\nDone");
        }
    }
}
