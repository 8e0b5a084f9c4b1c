/*
 * Opens the documents shipped inside the program: writes the embedded PDF to the user's documents
 * folder and opens it with the program the system uses for PDFs.
 */
using System.Diagnostics;
using System.IO;

namespace ThermoFAST.Utility
{
    /// <summary>
    /// The program's embedded documents.
    /// </summary>
    public static class Documentation
    {
        /// <summary>Writes the licence agreement to the documents folder and opens it.</summary>
        public static void ShowEula()
        {
            Directory.CreateDirectory(TFCalculator.DocumentsDirectory);
            string fileName = Path.Combine(TFCalculator.DocumentsDirectory, "ThermoFAST Licence Agreement.pdf");
            File.WriteAllBytes(fileName, Properties.Resources.ThermoFAST_Licence_Agreement);
            Process.Start(new ProcessStartInfo(fileName) { UseShellExecute = true });
        }
    }
}
