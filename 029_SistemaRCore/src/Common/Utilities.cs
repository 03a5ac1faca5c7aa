/*
 * Static helpers that set up a Serilog file logger in the results folder, wrap information and
 * error logging, and read a CSV file into a DataTable of string columns. InitializeLog must run
 * before WriteLog or ErrorLog for messages to reach the file.
 */
using Serilog;
using System;
using System.Data;
using System.IO;
using System.Text.RegularExpressions;

namespace Sistema_R_Core.Common
{
    class Utilities
    {
        public static void InitializeLog(Assessment analysisSettings)
        {
            // The file name joins the tick count, ProcessType and pIni. For example, tick 123456,
            // ProcessType "PML" and pIni 1 give R_Core_123456_PML_1.log.
            Log.Logger = new LoggerConfiguration().WriteTo.File(Path.Combine(analysisSettings.ResultsPath, String.Format("R_Core_{0}_{1}_{2}.log", System.Environment.TickCount, analysisSettings.ProcessType, analysisSettings.pIni))).CreateLogger();
        }
        public static void WriteLog(String msj)
        {
            Log.Information(String.Format("{0}", msj));
        }
        public static void ErrorLog(String msj)
        {
            Log.Error(String.Format("{0}", msj));
        }
        public static DataTable ConvertCSVtoDataTable(string strFilePath)
        {
            using StreamReader sr = new StreamReader(strFilePath);
            // The header line is split at every comma, with no quote handling. On an empty file
            // ReadLine returns null, so Split throws.
            string[] headers = sr.ReadLine().Split(',');
            DataTable dt = new DataTable();
            foreach (string header in headers)
            {
                dt.Columns.Add(header.Replace("\"",""));
            } // ADDED COLUMNS TO DATA TABLE
            while (!sr.EndOfStream)
            {
                // Splits only at commas followed by an even number of quotes, so commas inside
                // quoted fields stay put. For example, a,"b,c",d gives a, "b,c" and d, and the
                // quotes stay in the values.
                string[] rows = Regex.Split(sr.ReadLine(),",(?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)");
                DataRow dr = dt.NewRow();
                // Copies only as many fields as there are headers. A row with fewer fields throws
                // IndexOutOfRangeException, and extra fields are dropped.
                for (int i = 0; i < headers.Length; i++)
                {
                    dr[i] = rows[i];
                }
                dt.Rows.Add(dr);
            }// ADDED ROWS TO DATA TABLE
            return dt;
        }

    }
}
