/*
 * Prints one card terminal session through SIXTIM_FENBENIX. It sets merchant receipts to J and the
 * currency to CHF, then calls Init, Login, Activate, Balance, Deactivate and Logout in that order,
 * Init first because Login fails before it. After each step Show prints the result code, the TE
 * and SE texts and the receipts, and at the end it prints the DLL version and the unlock state.
 */
using System;
using CYDENEX;

namespace CydenexExample
{
    /// <summary>
    /// A POS session on the card terminal: each step, then its result code and receipts.
    /// </summary>
    static class Program
    {
        static void Show(string step, SIXTIM_FENBENIX terminal)
        {
            Console.WriteLine("== " + step + ": code " + terminal.SixTIM_Resultat_Code + " " + terminal.SixTIM_Resultat_TE + terminal.SixTIM_Resultat_SE);
            foreach (string beleg in new[] { terminal.SixTIM_Beleg1, terminal.SixTIM_Beleg2 })
            {
                // Steps without a receipt leave Beleg1 or Beleg2 empty, and those are skipped so
                // that only printed receipts get a separator line.
                if (!string.IsNullOrEmpty(beleg))
                {
                    Console.WriteLine(beleg);
                    Console.WriteLine("--");
                }
            }
        }

        static void Main()
        {
            var terminal = new SIXTIM_FENBENIX { SixTIM_HaendlerBeleg = "J", SixTIM_Waehrung = "CHF" };
            terminal.SixTIM_Init();
            Show("SixTIM_Init", terminal);
            terminal.SixTIM_Login();
            Show("SixTIM_Login", terminal);
            terminal.SixTIM_Activate();
            Show("SixTIM_Activate", terminal);
            terminal.SixTIM_Balance();
            Show("SixTIM_Balance", terminal);
            terminal.SixTIM_Deactivate();
            Show("SixTIM_Deactivate", terminal);
            terminal.SixTIM_Logout();
            Show("SixTIM_Logout", terminal);
            Console.WriteLine("SixTIM_DLLVersion: " + terminal.SixTIM_DLLVersion);
            Console.WriteLine("SixTIM_Freischaltung: " + terminal.SixTIM_Freischaltung);
        }
    }
}
