/*
 * Copies the two XML databases and the shipped INI into a fresh folder, runs the importer, and
 * checks the batch log. It then loads the XML files as DataSets to check the imported lines,
 * clients and articles in NEXT and the CONVERTIDO flags in ORIGEM. A second run in the same folder
 * checks that only the unconverted document is tried again.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using Xunit;

namespace isiTellelioImp.Tests
{
    // Runs the program on the shipped INI and the stand-in's two company databases, as the README does.
    public class TellelioImportTests
    {
        /// <summary>
        /// Reads db + ".xml" as a DataSet. If the table is missing, the indexer returns null.
        /// </summary>
        static DataTable Table(string folder, string db, string table)
        {
            var ds = new DataSet();
            ds.ReadXml(Path.Combine(folder, db + ".xml"));
            return ds.Tables[table];
        }

        [Fact]
        public void ImportsOriginDocumentsIntoNext()
        {
            var dir = ProgramChecksTests.NewFolder();
            foreach (var f in new[] { "ORIGEM.xml", "NEXT.xml", "isiTellelioImp.ini" })
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(dir, f));

            ProgramChecksTests.Run(dir, "isiTellelioImp.ini");

            var log = File.ReadAllText(Path.Combine(dir, "isiBatchImporter.TXT"));
            // Four documents are read: three produce FT/1/1, FT/1/2 and VFA/1/1, and the one with
            // ID 3 is logged as an error.
            Assert.Contains("Importação de 4 documentos.", log);
            foreach (var doc in new[] { "FT/1/1", "FT/1/2", "VFA/1/1" })
                Assert.Contains("Importação gerou documento: " + doc, log);
            Assert.Contains("Importação gerou erro: Documento com ID 3 não tem documento de equivalência. Não foi processado.", log);
            Assert.Contains("Cancelamento de Importação terminou com exito.", log);

            var lines = Table(dir, "NEXT", "DOCGCLIN").Rows.Cast<DataRow>().ToList();
            Assert.Equal(4, lines.Count);
            Assert.Contains(lines, l => (string)l["TPDOCUM"] == "VFA" && (string)l["ARMAZEM"] == "A2" && Convert.ToDouble(l["QUANT"]) == 100);
            Assert.Contains(Table(dir, "NEXT", "CLIENTES").Rows.Cast<DataRow>(), c => (string)c["CODIGO"] == "C002" && (string)c["NOME"] == "Cliente Dois");
            Assert.Contains(Table(dir, "NEXT", "ARTIGOS").Rows.Cast<DataRow>(), a => (string)a["CODIGO"] == "A002" && (string)a["NOME"] == "Porca");
            // Rows are compared in stored order. -1 marks a converted document, and NCR1 stays at
            // 0 because it had no equivalence. The empty string turns the concatenation into text.
            Assert.Equal(new[] { "FAC1:-1", "FAC2:-1", "VFC1:-1", "NCR1:0" },
                Table(dir, "ORIGEM", "DOCGCCAB").Rows.Cast<DataRow>().Select(r => r["TPDOC"] + "" + r["NNUMDOC"] + ":" + r["CONVERTIDO"]));

            ProgramChecksTests.Run(dir, "isiTellelioImp.ini");
            // Each run appends to the same log. Splitting on "Inicio" with either line ending and
            // taking the last piece isolates the second run, which finds just one document, NCR1,
            // still unconverted.
            Assert.Contains("Importação de 1 documentos.", File.ReadAllText(Path.Combine(dir, "isiBatchImporter.TXT")).Split(new[] { "Inicio\r\n", "Inicio\n" }, StringSplitOptions.None).Last());
        }
    }
}
