/*
 * Runs the built executable under mono in a chosen working folder, then returns the text of the
 * isiImporter.txt log that the program writes there. NewFolder gives each test an empty temporary
 * folder, so no log or INI from one run reaches another. The three tests check the logged messages
 * for a run with no argument, a missing INI, and an INI that names an unknown module.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace isiTellelioImp.Tests
{
    // Runs the built program under Mono, in a folder of its own, as the README starts it.
    public class ProgramChecksTests
    {
        internal static string Run(string folder, params string[] args)
        {
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "isiTellelioImp.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args))
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
            };
            // Sets the child process to a Portuguese UTF-8 locale, whatever the test machine's
            // locale is.
            psi.EnvironmentVariables["LANG"] = "pt_PT.UTF-8";
            // Waits at most 120000 ms, which is two minutes. The result of the wait is not
            // checked, so the log is read in whatever state it is in.
            using (var p = Process.Start(psi)) p.WaitForExit(120000);
            var log = Path.Combine(folder, "isiImporter.txt");
            // Returns an empty string when there is no log, so the Contains assertions fail
            // instead of throwing.
            return File.Exists(log) ? File.ReadAllText(log) : "";
        }

        internal static string NewFolder()
        {
            // The "N" format gives 32 hex digits with no hyphens, which makes a unique folder name
            // for each call.
            var dir = Path.Combine(Path.GetTempPath(), "isiTellelioImp-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void WithoutArgumentLogsUsage()
        {
            Assert.Contains("Execução falhou. Uso inválido de argumentos.", Run(NewFolder()));
        }

        [Fact]
        public void MissingIniIsLogged()
        {
            Assert.Contains("Não existe o ficheiro de configuração:nao_existe.ini", Run(NewFolder(), "nao_existe.ini"));
        }

        [Fact]
        public void UnknownModuleImportsNothing()
        {
            var dir = NewFolder();
            // The INI sets perclog to the test folder and lists only the module X9.
            File.WriteAllText(Path.Combine(dir, "x9.ini"), "[Modulos]\nModulos=X9\n[Api Next]\nperclog=" + dir + "\n");
            Assert.Contains("Configuração inválida. Módulo(s) desconhecido(s) ou inválido(s). <X9>", Run(dir, "x9.ini"));
            // No batch log appears, which shows that nothing was imported.
            Assert.False(File.Exists(Path.Combine(dir, "isiBatchImporter.TXT")));
        }
    }
}
