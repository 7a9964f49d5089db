/*
 * Keeps two SQLite tables in the database file whose path is given to the constructor. SolveLog
 * holds one solve date per option-set code and file path, and SolveIndex holds the whole list of
 * code/path pairs. Every method opens its own connection and creates its table if it is missing,
 * so there is no required call order. File paths are stored after Tools.GetRelativePath against
 * the database path, and GetSolveIndex resolves them back against the database file's folder.
 * Codes read from the index are looked up through the injected option-set DAO in the XML document
 * it identifies.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.Data.Sqlite;
using System;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DAOs
{
    public class SolveLogItemDao : ISolveLogItemDao, IDataAccessObject
    {
        /// <summary>
        /// Serves as the SQLite Data Source, as the base passed to Tools.GetRelativePath, and as
        /// the value getDatabaseIdentifier returns.
        /// </summary>
        private readonly string garberens3dbPath;
        /// <summary>
        /// Used only by GetSolveIndex, both to find the option-set XML file and to resolve stored
        /// codes against it.
        /// </summary>
        private readonly IOptSetDao optSetDao;

        /// <summary>
        /// Replaces any row for the same code and relative path, matched without regard to case,
        /// with one new row stamped with the current local time. The table therefore keeps at most
        /// one row per pair as long as rows are written only here.
        /// </summary>
        public void AddSolveLogItem(SolveItemDto solveItem)
        {
            // Computed once so that the delete and the insert use the same relative path.
            string path = Tools.GetRelativePath(solveItem.SourceFile.FilePath, garberens3dbPath);

            using (var connection = new SqliteConnection($"Data Source={garberens3dbPath}"))
            {
                connection.Open();

                try
                {
                    using (var command = connection.CreateCommand())
                    {
                        // first make sure it exists
                        command.CommandText =
                            @"CREATE TABLE IF NOT EXISTS SolveLog (OptionSetCode TEXT, FilePath TEXT, DateSolved TEXT);";

                        // Creating the table on every call lets the first write to a new database
                        // file succeed.
                        command.ExecuteNonQuery();
                        // delete if exists
                        command.CommandText = "DELETE FROM SolveLog WHERE LOWER(OptionSetCode) = @optSet AND LOWER(FilePath) = @filePath;";
                        // Both the column and the value are lowered, so "ABC" matches a stored
                        // "abc"; the insert below still keeps the original case.
                        command.Parameters.AddWithValue("@optSet", solveItem.OptSet.Code.ToLower());
                        command.Parameters.AddWithValue("@filePath", path.ToLower());

                        command.ExecuteNonQuery();

                        // The same command is reused, so the lowered delete parameters are cleared
                        // and the insert binds only its own three values.
                        command.Parameters.Clear();

                        // add the item
                        command.CommandText =
                            "INSERT INTO SolveLog (OptionSetCode, FilePath, DateSolved) VALUES (@optSet, @filePath, @dateSolved);";

                        command.Parameters.AddWithValue("@optSet", solveItem.OptSet.Code);
                        command.Parameters.AddWithValue("@filePath", path);
                        // Produces text such as "yyyy-MM-dd HH:mm:ss" on a 24-hour clock. The
                        // quoted colons stay literal instead of becoming the culture's time
                        // separator, which keeps the text in a form GetSolveLogDate can read back
                        // with GetDateTime.
                        command.Parameters.AddWithValue("@dateSolved", DateTime.Now.ToString("yyyy-MM-dd HH':'mm':'ss"));

                        command.ExecuteNonQuery();
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }

        public string getDatabaseIdentifier()
        {
            return garberens3dbPath;
        }

        /// <summary>
        /// Returns default(DateTime), which is DateTime.MinValue, when no row matches; if several
        /// rows match, the last one read wins.
        /// </summary>
        public DateTime GetSolveLogDate(SolveItemDto solveItem)
        {
            var dt = new DateTime();
            string path = Tools.GetRelativePath(solveItem.SourceFile.FilePath, garberens3dbPath);
            using (var connection = new SqliteConnection($"Data Source={garberens3dbPath}"))
            {
                connection.Open();

                try
                {
                    using (var command = connection.CreateCommand())
                    {
                        command.CommandText =
                            @"CREATE TABLE IF NOT EXISTS SolveLog (OptionSetCode TEXT, FilePath TEXT, DateSolved TEXT);";
                        command.ExecuteNonQuery();

                        string query = @"SELECT DateSolved FROM SolveLog WHERE LOWER(OptionSetCode) = @optSet AND LOWER(FilePath) = @filePath;";
                        command.CommandText = query;

                        command.Parameters.AddWithValue("@optSet", solveItem.OptSet.Code.ToLower());
                        command.Parameters.AddWithValue("@filePath", path.ToLower());

                        using (var reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                dt = reader.GetDateTime(0);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }

            return dt;
        }

        /// <summary>
        /// Replaces the whole index with the given list, so an empty list leaves SolveIndex empty.
        /// Codes and paths are stored with their original case.
        /// </summary>
        public void SaveSolveIndex(IList<SolveItemDto> solveItems)
        {
            using (var connection = new SqliteConnection($"Data Source={garberens3dbPath}"))
            {
                connection.Open();
                bool inTransaction = false;

                try
                {
                    using (var command = connection.CreateCommand())
                    {
                        command.CommandText =
                            $@"CREATE TABLE IF NOT EXISTS SolveIndex (OptionSetCode TEXT, FilePath TEXT);";

                        command.ExecuteNonQuery();

                        // The transaction is opened by SQL text, so the delete and all inserts
                        // commit together in one COMMIT rather than one at a time.
                        command.CommandText = "BEGIN TRANSACTION;";
                        command.ExecuteNonQuery();
                        // Tells the catch block whether a ROLLBACK is due; a failure before BEGIN
                        // or after COMMIT must not send one.
                        inTransaction = true;

                        // The delete runs inside the transaction, so it is undone if an insert
                        // later fails.
                        command.CommandText =
                            "DELETE FROM SolveIndex;";

                        command.ExecuteNonQuery();

                        foreach (var item in solveItems)
                        {
                            string relativePath = Tools.GetRelativePath(item.SourceFile.FilePath, garberens3dbPath);
                            command.CommandText =
                                "INSERT INTO SolveIndex (OptionSetCode, FilePath) VALUES (@optSet, @filePath);";

                            // Cleared on each pass so that every insert carries exactly the two
                            // parameters for its own item.
                            command.Parameters.Clear();
                            command.Parameters.AddWithValue("@optSet", item.OptSet.Code);
                            command.Parameters.AddWithValue("@filePath", relativePath);

                            command.ExecuteNonQuery();
                        }

                        command.CommandText = "COMMIT;";
                        command.ExecuteNonQuery();
                        inTransaction = false;
                    }
                }
                catch (Exception)
                {
                    if (inTransaction)
                    {
                        using (var rollback = connection.CreateCommand())
                        {
                            rollback.CommandText = "ROLLBACK;";
                            rollback.ExecuteNonQuery();
                        }
                    }
                    // Rethrows the original exception after the rollback; if the ROLLBACK itself
                    // throws, that exception is the one that propagates.
                    throw;
                }
            }
        }

        /// <summary>
        /// Rebuilds index items, resolving each stored code against the option set file and each
        /// relative path against the database file's folder.
        /// </summary>
        public IList<SolveItemDto> GetSolveIndex()
        {
            // The cast reaches getDatabaseIdentifier, whose value is loaded as XML. The document
            // is loaded once before reading, so every row reuses it.
            var fiOptSet = ((IDataAccessObject)optSetDao).getDatabaseIdentifier();
            var xMasterOptSet = System.Xml.Linq.XDocument.Load(fiOptSet);

            var siList = new List<SolveItemDto>();
            using (var connection = new SqliteConnection($"Data Source={garberens3dbPath}"))
            {
                connection.Open();

                try
                {
                    using (var command = connection.CreateCommand())
                    {
                        command.CommandText =
                            $@"CREATE TABLE IF NOT EXISTS SolveIndex (OptionSetCode TEXT, FilePath TEXT);";
                        command.ExecuteNonQuery();

                        command.CommandText = $@"SELECT OptionSetCode, FilePath FROM SolveIndex;";

                        using (var reader = command.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                bool isValidOptSet = true;

                                var optSet = new OptSetDto();
                                optSet.Code = reader.GetString(0);
                                // Only the code is filled in before the lookup; a null result is
                                // handled just below.
                                optSet = optSetDao.GetOptSet(xMasterOptSet, optSet, false);

                                // An unresolved code still produces an item, carrying the bare
                                // code and marked IsValid = false, so the row appears in the
                                // result instead of being dropped.
                                if (optSet == null)
                                {
                                    optSet = new OptSetDto();
                                    optSet.Code = reader.GetString(0);
                                    isValidOptSet = false;
                                }

                                // Example: with the database at C:\data\g.db and a stored
                                // "..\models\a.rvt", the result is C:\models\a.rvt. A stored
                                // rooted path comes back unchanged, because Path.Combine keeps the
                                // second argument when it is rooted.
                                string fullFilePath = reader.GetString(1);
                                // The stored path is relative to the database file, so it is
                                // resolved against that file's folder, keeping any parent steps.
                                fullFilePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(
                                    System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(garberens3dbPath)), fullFilePath));

                                var fileModel = new FileModelDto();
                                fileModel.FilePath = fullFilePath;

                                var siItem = new SolveItemDto(optSet, fileModel);
                                siItem.IsValid = isValidOptSet;

                                siList.Add(siItem);
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }

            return siList;
        }

        /// <summary>
        /// Both arguments are required, and null throws ArgumentNullException. The path is not
        /// checked for existence here.
        /// </summary>
        public SolveLogItemDao(string garberens3dbPath, IOptSetDao optSetDao)
        {
            this.garberens3dbPath = garberens3dbPath ?? throw new ArgumentNullException(nameof(garberens3dbPath), "Garberens3dbPath cannot be null.");
            this.optSetDao = optSetDao ?? throw new ArgumentNullException(nameof(optSetDao), "OptSetDao cannot be null.");
        }
    }
}
