/*
 * Runs the permutation test suite and writes each line it reports to the console, coloring the
 * line by its status and indenting it by its nesting level, then waits for a key before exiting.
 */
using System;
using SimplePermutate;

namespace ConsoleSimplePermutateTest
{
    class Program
    {
        static void Main(string[] args)
        {
            SimplePermutate.Tests.PermutateTests.PerformTests((line, indent, status) =>
            {
                switch (status)
                {
                    case SimplePermutate.Tests.PermutateTests.LineStatus.Start:
                        Console.ForegroundColor = ConsoleColor.Cyan;
                        break;

                    case SimplePermutate.Tests.PermutateTests.LineStatus.Good:
                        Console.ForegroundColor = ConsoleColor.Green;
                        break;

                    case SimplePermutate.Tests.PermutateTests.LineStatus.Bad:
                        Console.ForegroundColor = ConsoleColor.Red;
                        break;

                    case SimplePermutate.Tests.PermutateTests.LineStatus.Neutral:
                        Console.ResetColor();
                        break;
                }

                // The level is a count of steps, so level 1 becomes four spaces.
                string indentation = new string(' ', indent * 4);

                // Continuation lines of a multi-line value get four extra spaces, so wrapped lists
                // line up under their label rather than at the margin.
                Console.WriteLine("{0}{1}", indentation, line.Replace(Environment.NewLine, Environment.NewLine + "    " + indentation));
            });

            // Resets the color so the exit prompt doesn't keep the last test's color.
            Console.ResetColor();
            Console.WriteLine();
            Console.WriteLine("Press any key to exit...");
            Console.ReadKey();
        }
    }
}
