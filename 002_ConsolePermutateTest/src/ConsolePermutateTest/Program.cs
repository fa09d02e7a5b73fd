/*
 * Runs the permutation test suite and writes its report to the console, coloring each line by its
 * status and indenting it four spaces per level, then waits for a key.
 */
using System;

namespace ConsolePermutateTest
{
    class Program
    {
        static void Main(string[] args)
        {
            Tests.PermutateTests.PerformTests((line,indent,status) =>
            {
                switch (status)
                {
                    case Tests.PermutateTests.LineStatus.Start: Console.ForegroundColor = ConsoleColor.Cyan; break;
                    case Tests.PermutateTests.LineStatus.Good: Console.ForegroundColor = ConsoleColor.Green; break;
                    case Tests.PermutateTests.LineStatus.Bad: Console.ForegroundColor = ConsoleColor.Red; break;
                    case Tests.PermutateTests.LineStatus.Neutral: Console.ResetColor(); break;
                }
                Console.WriteLine("{0}{1}", new String(' ', indent * 4), line);
            });
            // Keeps the window open until a key is pressed.
            Console.ReadKey();
        }
    }
}
