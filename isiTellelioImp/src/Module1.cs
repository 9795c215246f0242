/*
 * Runs a command-line import driven by an INI configuration file whose path is the first argument,
 * and writes progress and errors to text logs. Main checks the argument and hands the path to
 * Execute. Execute accepts only certain Modulos values, creates a provider and disposes of it
 * afterwards. MainImportacao copies the INI settings into that provider, opens its connections and
 * passes each pending document through a fixed chain of provider steps. It closes the connections
 * whatever the outcome. Every message goes through Log, which appends one timestamped line per
 * call.
 */
using velvovoGcoConnector2022;
using quataLia;
using velvovoKernel2022;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Data;
using System.IO;

namespace isiTellelioImp
{
    [StandardModule]
    internal sealed class Module1
    {
        [STAThread]
        public static void Main()
        {
            string str = string.Empty;
            // Index 0 holds the program's own path, so the configuration path is index 1, and any
            // further arguments are ignored.
            string[] commandLineArgs = Environment.GetCommandLineArgs();
            try
            {
                if (commandLineArgs.Length > 1)
                {
                    if (File.Exists(commandLineArgs[1]))
                    {
                        Module1.Execute(commandLineArgs[1]);
                    }
                    else
                    {
                        str = "Execução falhou. Não existe o ficheiro de configuração:" + commandLineArgs[1] + "\r\n";
                        str += "Modo de usar:\r\n";
                        str += "isiTellelioImp Percurso_e_Nome_Ficheiro_Configuração.INI\r\n";
                        // The relative name isiImporter.txt resolves against the current working
                        // directory, not the executable's folder.
                        Module1.Log("isiImporter.txt", str);
                    }
                }
                else
                {
                    str = "Execução falhou. Uso inválido de argumentos.";
                    str += "Modo de usar:";
                    str += "isiTellelioImp Percurso_e_Nome_Ficheiro_Configuração.INI";
                    Module1.Log("isiImporter.txt", str);
                }
            }
            catch (Exception ex)
            {
                // Only the outer message and one level of InnerException are logged; deeper inner
                // exceptions and stack traces are dropped.
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                str = exception.Message;
                if (!Information.IsNothing(exception.InnerException))
                {
                    str = str + "\r\n" + exception.InnerException.Message;
                }
                // Log has no handler of its own, so if the log file cannot be opened here the
                // exception leaves Main.
                Module1.Log("isiImporter.txt", str);
                ProjectData.ClearProjectError();
            }
        }

        private static void Execute(string sConfigfl)
        {
            IniFile iniFile = null;
            string s = string.Empty;
            IDataProvider provider;
            Importer importer = new Importer();
            Module1.Log("isiImporter.txt", "Processamento com base em: " + sConfigfl);
            try
            {
                iniFile = new IniFile(sConfigfl);
                s = iniFile.Read("Modulos", "Modulos");
                // Trimming and upper-casing make the match tolerant of case and spacing, so " m8 "
                // is accepted as M8, while the rejection message shows the raw value s.
                string modulos = s.Trim().ToUpper();
                // The third argument false makes this an ordinary binary comparison, which is safe
                // here because modulos is already upper-case.
                if (Operators.CompareString(modulos, "M4", false) == 0 || Operators.CompareString(modulos, "M8", false) == 0 || Operators.CompareString(modulos, "M822", false) == 0)
                {
                    provider = importer.Create(Importer.CustumerProviders.Tellelio);
                    // The provider is let go even when MainImportacao throws; the exception then
                    // goes to the catch below.
                    try
                    {
                        Module1.MainImportacao(provider, iniFile);
                    }
                    finally
                    {
                        importer.Dispose(ref provider);
                    }
                }
                else
                    Module1.Log("isiImporter.txt", "Configuração inválida. Módulo(s) desconhecido(s) ou inválido(s). <" + s + ">");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                string str = exception.Message;
                if (!Information.IsNothing(exception.InnerException))
                    str = str + "\r\n" + exception.InnerException.Message;
                Module1.Log("isiImporter.txt", str);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Fills the provider's properties, builds the document equivalence list and then runs the
        /// import. Everything before ConnectionsOpen sits in a checked block, so an integer
        /// overflow there throws instead of wrapping.
        /// </summary>
        private static void MainImportacao(IDataProvider provider, IniFile ifl)
        {
            DataTable dataTable;
            Result result;
            string logFolder;
            string logFile;
            checked
            {
                IDataProvider dataProvider = provider;
                // Each call passes a setting name and the group that holds it; for example,
                // Servidor appears in both the origin and the NEXT groups and feeds different
                // properties.
                dataProvider.DataSource = ifl.Read("Servidor", "Ligação BD ORIGEM");
                dataProvider.User = ifl.Read("Username", "Ligação BD ORIGEM");
                dataProvider.Password = ifl.Read("Password", "Ligação BD ORIGEM");
                dataProvider.Book = ifl.Read("Empresa", "Ligação BD ORIGEM");
                dataProvider.XGCOPassword = ifl.Read("password", "Api Next");
                dataProvider.XGCOLogin = ifl.Read("Login", "Api Next");
                dataProvider.XGCOEmpresa = ifl.Read("Empresa", "Api Next");
                dataProvider.XGCOPercLog = ifl.Read("perclog", "Api Next");
                dataProvider.XGCOPercWin = ifl.Read("PercWindow", "Api Next");
                dataProvider.BDServer = ifl.Read("Servidor", "Ligação BD NEXT");
                dataProvider.BDUser = ifl.Read("Username", "Ligação BD NEXT");
                dataProvider.BDPassword = ifl.Read("Password", "Ligação BD NEXT");
                dataProvider.BDDataBase = ifl.Read("Empresa", "Ligação BD NEXT");
                dataProvider.ExtraParam01 = ifl.Read("TiposDocVd", "Documentos de Venda");
                dataProvider.ExtraParam02 = ifl.Read("TiposDocCp", "Documentos de Compra");
                dataProvider.ExtraParam03 = ifl.Read("ArmazemDocVd", "Documentos de Venda");
                dataProvider.ExtraParam04 = ifl.Read("ArmazemDocCp", "Documentos de Compra");
                dataProvider.ExtraParam05 = ifl.Read("Cliente", "Terceiros Base");
                dataProvider.ExtraParam06 = ifl.Read("Fornecedor", "Terceiros Base");
                dataProvider.ExtraParam07 = ifl.Read("Vendas", "Artigos Base");
                dataProvider.ExtraParam08 = ifl.Read("Compras", "Artigos Base");
                dataProvider.ExtraParam09 = ifl.Read("Data", "Data Inicial");
                dataProvider.ExtraParam10 = ifl.Read("Sectores", "Sectores de Venda");
                // The Modulos setting that Execute already validated is passed on as well, so the
                // provider can see which module was chosen.
                dataProvider.ExtraParam11 = ifl.Read("Modulos", "Modulos");
                int docCount = 0;
                string str5 = ifl.Read("ImpNumeroDocs", "Equivalencia Documentos");
                // If ImpNumeroDocs is missing or not a number, TryParse leaves docCount at 0, the
                // loop never runs and the provider gets an empty array.
                int.TryParse(str5, out docCount);
                string[] strArray = new string[0];
                int nextIndex = 1;
                for (int index3 = 1; index3 <= docCount; ++index3)
                {
                    str5 = ifl.Read("ImpDoc_" + index3.ToString().Trim(), "Equivalencia Documentos");
                    if (Operators.CompareString(str5, "", false) != 0)
                    {
                        // Index 0 is never filled, so non-empty entries start at 1 and CopyArray
                        // keeps earlier ones as the array grows. With ImpNumeroDocs=3 and an empty
                        // ImpDoc_2, the result is {null, ImpDoc_1, ImpDoc_3}, with length 3.
                        strArray = (string[])Utils.CopyArray(strArray, new string[nextIndex + 1]);
                        strArray[nextIndex] = str5;
                        ++nextIndex;
                    }
                }
                dataProvider.DocumentosEquivalencias = strArray;
                // This clears only the local alias; provider still refers to the same object and
                // is used below.
                dataProvider = null;
                logFolder = ifl.Read("perclog", "Api Next");
                // Ensures the log folder path ends in the platform's directory separator before
                // appending the file name, so "C:\Logs" and "C:\Logs\" both give
                // "C:\Logs\isiBatchImporter.TXT" ("/logs" gives "/logs/isiBatchImporter.TXT"). An
                // empty perclog gives a path at the root.
                logFile = Conversions.ToString(Operators.ConcatenateObject(Interaction.IIf((string.Compare(Strings.Right(logFolder, 1), Path.DirectorySeparatorChar.ToString(), false) == 0), logFolder, logFolder + Path.DirectorySeparatorChar.ToString()), "isiBatchImporter.TXT"));
                // Inicio is written before connections are attempted, so each run's block in the
                // batch log starts even when opening fails.
                Module1.Log(logFile, "Inicio");
                result = provider.ConnectionsOpen();
            }
            try
            {
                if (result.Tipo != Result.EnumResultType.resultOK)
                {
                    Module1.Log(logFile, "Importação gerou erro ao estabelecer ligações. " + result.Mensagem);
                }
                else
                {
                    // The rows must supply the Id, DocOrTipo, DocOrSerie and DocOrNumero columns.
                    // If one is missing, the DataRow indexer throws, the loop ends and the
                    // exception reaches Execute.
                    dataTable = provider.DocumentosParaImportar;
                    Module1.Log(logFile, "Importação de " + Conversions.ToString(dataTable.Rows.Count) + " documentos.");
                    IEnumerator iterator = null;
                    try
                    {
                        iterator = dataTable.Rows.GetEnumerator();
                        DataRow row;

                        while (iterator.MoveNext())
                        {
                            row = (DataRow)iterator.Current;
                            // The first number is the row's Id value, not its position, so the
                            // "x/total" in the log does not have to count up from 1.
                            Module1.Log(logFile, "Inicio Importação de " + row["Id"].ToString() + "/" + Conversions.ToString(dataTable.Rows.Count) + ". Documento origem " + row["DocOrTipo"].ToString() + "/" + row["DocOrSerie"].ToString() + "/" + row["DocOrNumero"].ToString());
                            // If this call fails, the document is only logged and skipped, and no
                            // cancellation is attempted because nothing was fetched.
                            result = provider.DocumentoEmProcessamento(row["Id"].ToString());
                            if (result.Tipo == Result.EnumResultType.resultOK)
                            {
                                VelvovoDocComercial isiDocComercial = provider.DocumentoParaImportar(row["Id"].ToString());
                                // Each later step runs only while the document's Res is still
                                // resultOK. Once a step leaves another result, the remaining steps
                                // are skipped and control falls through to the cancellation
                                // branch.
                                if (isiDocComercial.Res.Tipo == Result.EnumResultType.resultOK)
                                    provider.DocumentoPreProcessar(isiDocComercial);
                                if (isiDocComercial.Res.Tipo == Result.EnumResultType.resultOK)
                                    provider.DocumentoImportar(isiDocComercial);
                                if (isiDocComercial.Res.Tipo == Result.EnumResultType.resultOK)
                                    provider.DocumentoPosProcessar(isiDocComercial);
                                if (isiDocComercial.Res.Tipo == Result.EnumResultType.resultOK)
                                {
                                    // A document is reported as processed only after all four
                                    // steps kept Res at resultOK.
                                    provider.DocumentoProcessado(row["Id"].ToString());
                                    Module1.Log(logFile, "Importação gerou documento: " + isiDocComercial.Header.TipoDocumento + "/" + Conversions.ToString(isiDocComercial.Header.Serie) + "/" + Conversions.ToString(isiDocComercial.Header.NossoNoDocumento));
                                    // Extra documents that the import created are listed from
                                    // DocsCriados, one log line each, after the main document.
                                    if (isiDocComercial.DocsCriados.Count > 0)
                                    {
                                        foreach (VelvovoDocComKey isiDocComKey in isiDocComercial.DocsCriados)
                                            Module1.Log(logFile, "Importação gerou sub-documento: " + isiDocComKey.TipoDocumento + "/" + Conversions.ToString(isiDocComKey.Serie) + "/" + Conversions.ToString(isiDocComKey.Numero));
                                    }
                                }
                                else
                                {
                                    Module1.Log(logFile, "Importação gerou erro: " + isiDocComercial.Res.Mensagem);
                                    // Cancellation receives the partly processed document object
                                    // itself, while DocumentoProcessado took only the Id. Its own
                                    // outcome is logged but does not stop the loop.
                                    result = provider.DocumentoCancelarProcessamento(isiDocComercial);
                                    if (result.Tipo == Result.EnumResultType.resultOK)
                                        Module1.Log(logFile, "Cancelamento de Importação terminou com exito.");
                                    else
                                        Module1.Log(logFile, "Cancelamento de Importação terminou com o erro:" + result.Mensagem);
                                }
                            }
                            else
                            {
                                Module1.Log(logFile, "Importação gerou erro: " + result.Mensagem);
                            }
                            Module1.Log(logFile, "Fim Importação de " + row["Id"].ToString());
                        }
                    }
                    finally
                    {
                        // This copies what a foreach does: the enumerator is disposed only if it
                        // implements IDisposable.
                        if (iterator is IDisposable)
                            (iterator as IDisposable).Dispose();
                    }
                }
            }
            finally
            {
                // Connections are closed on both paths, after a failed open as well as after the
                // loop, and also when the loop throws; Execute then catches the exception.
                result = provider.ConnectionsClose();
            }
            // Fim and the blank separator line are written only when no exception escaped, so a
            // run cut short by an exception has no closing lines in the batch log.
            Module1.Log(logFile, "Fim");
            Module1.Log(logFile, "");
        }

        private static void Log(string sFile, string sTxt)
        {
            // AppendText creates the file if it is missing. The writer is opened and closed on
            // every call, so each line is flushed at once.
            using (StreamWriter streamWriter = File.AppendText(sFile))
                streamWriter.WriteLine("{0} {1} :{2}", DateTime.Now.ToString("dd-MM-yyyy"), DateTime.Now.ToString("HH:mm:ss"), sTxt);
        }
    }
}
