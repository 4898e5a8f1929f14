/*
 * Computes per-respondent indices from item scores held in DataTables and builds per-respondent
 * inputs for TurfData and FrequencyTurfData. The questions table drives everything. Its rows with
 * DontUse = 0 are the items in use, and its ColumnName and FrequencyColumnName values name columns
 * of the raw respondent table. GetMaxDiffIndicesPerRespondent must run first: it adds four derived
 * columns per used item, copies the raw table up to three times, and fills one contiguous slice of
 * rows in each copy, running the extra slices on worker threads. GetMaxDiffIndices and
 * GetDataForTurf then read each row from the copy that computed it, so NumberOfCPU and the raw row
 * count must stay unchanged in between. GetAverageIndex and GetDataForFrequencyTurf read only the
 * raw table and do not need that step.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using static Sylanix.Formulas.TurfCalculator;

namespace Sylanix.Formulas
{
    public class MaxDiffCalculator 
    {
        #region Properties
        /// <summary>
        /// Raw respondent table, one row per respondent. It gains the r, rr, rrr and i columns, but
        /// the computed values are written only into the CPU copies.
        /// </summary>
        private DataTable m_rawDataTable;
        public DataTable RawDataTable
        {
            get { return m_rawDataTable; }
            set { m_rawDataTable = value; }
        }


        /// <summary>
        /// Full copy made by slice 0 on the calling thread. When NumberOfCPU is 1 it is the only
        /// copy that holds results.
        /// </summary>
        private DataTable m_rawDataTableCPU1;
        public DataTable RawDataTableCPU1
        {
            get { return m_rawDataTableCPU1; }
            set { m_rawDataTableCPU1 = value; }
        }


        /// <summary>
        /// Full copy made and filled by the worker thread for slice 1. It is read only for rows in
        /// that slice.
        /// </summary>
        private DataTable m_rawDataTableCPU2;
        public DataTable RawDataTableCPU2
        {
            get { return m_rawDataTableCPU2; }
            set { m_rawDataTableCPU2 = value; }
        }


        /// <summary>
        /// Full copy made and filled by the worker thread for slice 2. It is read only for rows in
        /// that slice.
        /// </summary>
        private DataTable m_rawDataTableCPU3;
        public DataTable RawDataTableCPU3
        {
            get { return m_rawDataTableCPU3; }
            set { m_rawDataTableCPU3 = value; }
        }


        private DataTable m_questionsDataTable;
        public DataTable QuestionsDataTable
        {
            get { return m_questionsDataTable; }
            set { m_questionsDataTable = value; }
        }


        /// <summary>
        /// Count of questions with DontUse = 0, taken once in the constructor. It divides the row
        /// mean and scales the indices so that a row's i values sum to this count times 100.
        /// </summary>
        private int m_numberOfSelectedQuestions;
        public int NumberOfSelectedQuestions
        {
            get { return m_numberOfSelectedQuestions; }
            set { m_numberOfSelectedQuestions = value; }
        }


        /// <summary>
        /// Enters the rr term exp(r) / (exp(r) + n - 1). It is set before any slice runs because
        /// the worker threads read it.
        /// </summary>
        private int m_numberOfItemsPerScreen;
        public int NumberOfItemsPerScreen
        {
            get { return m_numberOfItemsPerScreen; }
            set { m_numberOfItemsPerScreen = value; }
        }


        /// <summary>
        /// At most 3, because only three copy tables and three slice methods exist.
        /// </summary>
        private int m_numberOfCPU;
        public int NumberOfCPU
        {
            get { return m_numberOfCPU; }
            set { m_numberOfCPU = value; }
        }


        /// <summary>
        /// Number of worker threads still running. Each worker decrements the backing field with
        /// Interlocked, and the caller polls it until it reaches 0.
        /// </summary>
        private int m_threadingActiveCounter;
        public int ThreadingActiveCounter
        {
            get { return m_threadingActiveCounter; }
            set { m_threadingActiveCounter = value; }
        }
        #endregion

        public MaxDiffCalculator(DataTable rawDataTable, DataTable questionsDataTable, int numberOfCPU = 1)
        {
 	        RawDataTable = rawDataTable;
            QuestionsDataTable = questionsDataTable;
            // Later used as a divisor, so with no used questions the row mean becomes 0/0.
            NumberOfSelectedQuestions = QuestionsDataTable.Select("DontUse = 0").Length;
            // A request for more than 3 is capped here; the slice logic has no branch beyond k ==
            // 2.
            NumberOfCPU = Math.Min(numberOfCPU, 3);
        }

        public void GetMaxDiffIndicesPerRespondent(int numberOfItemsPerScreen)
        {
            // Columns must exist before the copies are taken so that each copy inherits them. On a
            // repeated call, columns that already exist are reused, not added again.
            foreach (DataRow row in QuestionsDataTable.Rows)
            {
                string columnName = Convert.ToString(row["ColumnName"]);
                if (Convert.ToInt32(row["DontUse"]) == 0)
                {
                    if (!RawDataTable.Columns.Contains("r" + columnName))
                        RawDataTable.Columns.Add(new DataColumn("r" + columnName, typeof(double)));
                    if (!RawDataTable.Columns.Contains("rr" + columnName))
                        RawDataTable.Columns.Add(new DataColumn("rr" + columnName, typeof(double)));
                    if (!RawDataTable.Columns.Contains("rrr" + columnName))
                        RawDataTable.Columns.Add(new DataColumn("rrr" + columnName, typeof(double)));
                    if (!RawDataTable.Columns.Contains("i" + columnName))
                        RawDataTable.Columns.Add(new DataColumn("i" + columnName, typeof(double)));
                }
            }
            NumberOfItemsPerScreen = numberOfItemsPerScreen;
            // Use threads to improve performance
            if (NumberOfCPU == 1) GetPartialMaxDiffTable(0);
            else
            {
                // Set before any thread starts, so a worker that finishes early cannot leave the
                // wait loop with work still pending.
                ThreadingActiveCounter = NumberOfCPU - 1;
                // k == 1 starts the slice-1 method and k == 2 the slice-2 method, so with
                // NumberOfCPU = 2 only one worker is started.
                for (int k = 1; k < NumberOfCPU; k++)
                {
                    if (k == 1)
                    {
                        Thread t = new Thread(new ParameterizedThreadStart(GetPartialMaxDiffTablePART2));
                        t.Start(k);
                    }
                    if (k == 2)
                    {
                        Thread t = new Thread(new ParameterizedThreadStart(GetPartialMaxDiffTablePART3));
                        t.Start(k);
                    }
                }
                // Slice 0 runs on the calling thread while the workers run. The loop below then
                // sleeps in 50 ms steps until every worker has decremented the counter.
                GetPartialMaxDiffTable(0);

                while (ThreadingActiveCounter > 0) System.Threading.Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Takes its own full copy of the raw table and computes one slice of it. For each row it
        /// subtracts the row mean of the used items, maps each deviation through exp(r) / (exp(r) +
        /// n - 1) * 100, and normalises these values to shares. Each share is then scaled by the
        /// used-item count times 100.
        /// </summary>
        private void GetPartialMaxDiffTable(object k)
        {
            RawDataTableCPU1 = RawDataTable.Copy(); 
            // Integer division gives contiguous, non-overlapping slices that cover every row. For
            // example, 10 rows on 3 CPUs give 0..3, 3..6 and 6..10, so the last slice gets the
            // remainder.
            int beginIndex = Convert.ToInt32(k) * RawDataTableCPU1.Rows.Count / NumberOfCPU;
            int endIndex = (Convert.ToInt32(k) + 1) * RawDataTableCPU1.Rows.Count / NumberOfCPU;
            for (int i = beginIndex; i < endIndex; i++)
            {
                // The mean must be complete before the next loop, because every r value depends on
                // it.
                double rowMeanValue = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        rowMeanValue += Convert.ToDouble(RawDataTableCPU1.Rows[i][columnName]);
                    }
                }
                rowMeanValue /= NumberOfSelectedQuestions;
                double rowSum = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        RawDataTableCPU1.Rows[i]["r" + columnName] = Convert.ToDouble(RawDataTableCPU1.Rows[i][columnName]) - rowMeanValue;
                        // Example with 3 items scored 1, 0 and -1 (mean 0) and 4 items per screen:
                        // rr = e/(e+3)*100 ≈ 47.54, 1/4*100 = 25, and 0.368/3.368*100 ≈ 10.92,
                        // giving a rowSum of about 83.46.
                        RawDataTableCPU1.Rows[i]["rr" + columnName] = Math.Exp(Convert.ToDouble(RawDataTableCPU1.Rows[i]["r" + columnName])) / (Math.Exp(Convert.ToDouble(RawDataTableCPU1.Rows[i]["r" + columnName])) + NumberOfItemsPerScreen - 1) * 100;
                        rowSum += Convert.ToDouble(RawDataTableCPU1.Rows[i]["rr" + columnName]);
                    }
                }
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        // rr is divided by the full rowSum, so this loop cannot be merged into the
                        // previous one. Continuing the example, rrr ≈ 0.570, 0.300 and 0.131.
                        RawDataTableCPU1.Rows[i]["rrr" + columnName] = Convert.ToDouble(RawDataTableCPU1.Rows[i]["rr" + columnName]) / rowSum;
                        // Continuing the example, i ≈ 171, 90 and 39. They sum to 3 × 100, so an
                        // item at the row's average share scores 100.
                        RawDataTableCPU1.Rows[i]["i" + columnName] = Convert.ToDouble(RawDataTableCPU1.Rows[i]["rrr" + columnName]) * NumberOfSelectedQuestions * 100;
                    }
                }
            }
        }

        /// <summary>
        /// Same computation as slice 0, but on its own copy, so threads never write to the same
        /// table.
        /// </summary>
        private void GetPartialMaxDiffTablePART2(object k)
        {
            RawDataTableCPU2 = RawDataTable.Copy(); 
            int beginIndex = Convert.ToInt32(k) * RawDataTableCPU2.Rows.Count / NumberOfCPU;
            int endIndex = (Convert.ToInt32(k) + 1) * RawDataTableCPU2.Rows.Count / NumberOfCPU;
            for (int i = beginIndex; i < endIndex; i++)
            {
                double rowMeanValue = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        rowMeanValue += Convert.ToDouble(RawDataTableCPU2.Rows[i][columnName]);
                    }
                }
                rowMeanValue /= NumberOfSelectedQuestions;
                double rowSum = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        RawDataTableCPU2.Rows[i]["r" + columnName] = Convert.ToDouble(RawDataTableCPU2.Rows[i][columnName]) - rowMeanValue;
                        RawDataTableCPU2.Rows[i]["rr" + columnName] = Math.Exp(Convert.ToDouble(RawDataTableCPU2.Rows[i]["r" + columnName])) / (Math.Exp(Convert.ToDouble(RawDataTableCPU2.Rows[i]["r" + columnName])) + NumberOfItemsPerScreen - 1) * 100;
                        rowSum += Convert.ToDouble(RawDataTableCPU2.Rows[i]["rr" + columnName]);
                    }
                }
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        RawDataTableCPU2.Rows[i]["rrr" + columnName] = Convert.ToDouble(RawDataTableCPU2.Rows[i]["rr" + columnName]) / rowSum;
                        RawDataTableCPU2.Rows[i]["i" + columnName] = Convert.ToDouble(RawDataTableCPU2.Rows[i]["rrr" + columnName]) * NumberOfSelectedQuestions * 100;
                    }
                }
            }
            // Must stay the last step; the caller treats a counter of 0 as all copies being
            // filled.
            Interlocked.Decrement(ref m_threadingActiveCounter);
        }

        /// <summary>
        /// Same computation as slice 0, on the third copy.
        /// </summary>
        private void GetPartialMaxDiffTablePART3(object k)
        {
            RawDataTableCPU3 = RawDataTable.Copy(); 
            int beginIndex = Convert.ToInt32(k) * RawDataTableCPU3.Rows.Count / NumberOfCPU;
            int endIndex = (Convert.ToInt32(k) + 1) * RawDataTableCPU3.Rows.Count / NumberOfCPU;
            for (int i = beginIndex; i < endIndex; i++)
            {
                double rowMeanValue = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        rowMeanValue += Convert.ToDouble(RawDataTableCPU3.Rows[i][columnName]);
                    }
                }
                rowMeanValue /= NumberOfSelectedQuestions;
                double rowSum = 0;
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        RawDataTableCPU3.Rows[i]["r" + columnName] = Convert.ToDouble(RawDataTableCPU3.Rows[i][columnName]) - rowMeanValue;
                        RawDataTableCPU3.Rows[i]["rr" + columnName] = Math.Exp(Convert.ToDouble(RawDataTableCPU3.Rows[i]["r" + columnName])) / (Math.Exp(Convert.ToDouble(RawDataTableCPU3.Rows[i]["r" + columnName])) + NumberOfItemsPerScreen - 1) * 100;
                        rowSum += Convert.ToDouble(RawDataTableCPU3.Rows[i]["rr" + columnName]);
                    }
                }
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    string columnName = Convert.ToString(row["ColumnName"]);
                    if (Convert.ToInt32(row["DontUse"]) == 0)
                    {
                        RawDataTableCPU3.Rows[i]["rrr" + columnName] = Convert.ToDouble(RawDataTableCPU3.Rows[i]["rr" + columnName]) / rowSum;
                        RawDataTableCPU3.Rows[i]["i" + columnName] = Convert.ToDouble(RawDataTableCPU3.Rows[i]["rrr" + columnName]) * NumberOfSelectedQuestions * 100;
                    }
                }
            }
            Interlocked.Decrement(ref m_threadingActiveCounter);
        }
        
        /// <summary>
        /// Writes into resultFieldName, for each question, the weight-averaged i value across all
        /// respondents. Each row is read from the copy that computed it. With weights 1 and 3 and i
        /// values 80 and 120, the result is (80 + 360) / 4 = 110.
        /// </summary>
        public DataTable GetMaxDiffIndices(string resultFieldName)
        {
            #region Compute weight total
            double weightTotal = 0;
            // The denominator covers every raw row. A zero total makes the results non-finite.
            foreach (DataRow row in RawDataTable.Rows)
	        {
                weightTotal += Convert.ToDouble(row["weight"]);
	        }
            #endregion
            foreach (DataRow row in QuestionsDataTable.Rows)
            {                
                string columnName = (string)row["ColumnName"];
                // Questions with no i column get -1 instead of an average. This is normally the
                // case for questions whose DontUse was not 0 when the per-respondent step ran.
                if (RawDataTable.Columns.Contains("i" + columnName))
                {
                    double weightedMeanValue = 0;
                    for (int k = 0; k < NumberOfCPU; k++)
                    {
                        // Must use the same slicing formula as the slice methods so that row i is
                        // taken from the copy that filled it.
                        int beginIndex = k * RawDataTable.Rows.Count / NumberOfCPU;
                        int endIndex = (k + 1) * RawDataTable.Rows.Count / NumberOfCPU;
                        for (int i = beginIndex; i < endIndex; i++)
                        {       
                            if (k == 0) weightedMeanValue += Convert.ToDouble(RawDataTableCPU1.Rows[i]["i" + columnName]) * Convert.ToDouble(RawDataTableCPU1.Rows[i]["weight"]);
                            else if (k == 1) weightedMeanValue += Convert.ToDouble(RawDataTableCPU2.Rows[i]["i" + columnName]) * Convert.ToDouble(RawDataTableCPU2.Rows[i]["weight"]);
                            else weightedMeanValue += Convert.ToDouble(RawDataTableCPU3.Rows[i]["i" + columnName]) * Convert.ToDouble(RawDataTableCPU3.Rows[i]["weight"]);
                        }
                    }
                    weightedMeanValue /= weightTotal;
                    row[resultFieldName] = weightedMeanValue;
                }
                else
                {
                    row[resultFieldName] = -1;
                }
            }
            // The same questions table instance is returned, now holding the new values.
            return QuestionsDataTable;
        }

        /// <summary>
        /// Builds one TurfData per respondent. It holds a bitmask of the items whose i value is
        /// above turfCutOff, plus the row's weight and optional turf weight. Entries are listed in
        /// raw row order.
        /// </summary>
        public List<TurfData> GetDataForTurf(int turfCutOff = 150, bool maxDiffSpecialWeight = true)
        {
            List<TurfData> TurfDataList = new List<TurfData>();
            // The sort by Fixed, then ColumnName, fixes each item's bit position.
            // GetDataForFrequencyTurf uses the same filter and sort, so positions match between
            // the two lists.
            DataRow[] QuestionsToBeUsed = QuestionsDataTable.Select("DontUse=0", "Fixed, ColumnName");
            for (int k = 0; k < NumberOfCPU; k++)
            {
                int beginIndex = k * RawDataTable.Rows.Count / NumberOfCPU;
                int endIndex = (k + 1) * RawDataTable.Rows.Count / NumberOfCPU;
                for (int i = beginIndex; i < endIndex; i++)
                {
                    long choices = 0;
                    int itemNr = -1;
                    foreach (DataRow row in QuestionsToBeUsed)
                    {
                        itemNr += 1;
                        string columnValue = string.Empty;
                        string columnName = (string)row["ColumnName"];
                        double value = 0;
                        if (k == 0) value = Convert.ToDouble(RawDataTableCPU1.Rows[i]["i" + columnName]);
                        else if (k == 1) value = Convert.ToDouble(RawDataTableCPU2.Rows[i]["i" + columnName]);
                        else value = Convert.ToDouble(RawDataTableCPU3.Rows[i]["i" + columnName]);
                        // The test is strictly greater, so a value exactly at the cutoff does not
                        // count.
                        if (value > turfCutOff)
                            columnValue = "1";
                        else
                            columnValue = "0";
                        // Item n sets bit n. With i values 171, 90 and 39 and the default cutoff
                        // of 150, choices = 1. Each item gets a distinct bit only while there are
                        // at most 64 items.
                        if (columnValue == "1")
                            choices |= (long)1 << itemNr;
                    }
                    // The -1 in specialWeight stays when the weightTurf column is absent or
                    // maxDiffSpecialWeight is false.
                    double weight = -1;
                    double specialWeight = -1;
                    if (k == 0)
                    {
                        weight = Convert.ToDouble(RawDataTableCPU1.Rows[i]["weight"]);
                        if (RawDataTableCPU1.Columns.Contains("weightTurf") && maxDiffSpecialWeight == true)
                            specialWeight = Convert.ToDouble(RawDataTableCPU1.Rows[i]["weightTurf"]);
                    }
                    else if (k == 1)
                    {
                        weight = Convert.ToDouble(RawDataTableCPU2.Rows[i]["weight"]);
                        if (RawDataTableCPU2.Columns.Contains("weightTurf") && maxDiffSpecialWeight == true)
                            specialWeight = Convert.ToDouble(RawDataTableCPU2.Rows[i]["weightTurf"]);
                    }
                    else
                    {
                        weight = Convert.ToDouble(RawDataTableCPU3.Rows[i]["weight"]);
                        if (RawDataTableCPU3.Columns.Contains("weightTurf") && maxDiffSpecialWeight == true)
                            specialWeight = Convert.ToDouble(RawDataTableCPU3.Rows[i]["weightTurf"]);
                    }
                    TurfDataList.Add(new TurfData(choices, weight, specialWeight));
                }
            }
            return TurfDataList;
        }

        /// <summary>
        /// Computes, for every question including unused ones, the weight-averaged value of its
        /// FrequencyColumnName column. The result is written into AverageIndex as text with 2
        /// decimals when frequencydecimals is 2, and 1 decimal otherwise.
        /// </summary>
        public DataTable GetAverageIndex(int frequencydecimals)
        {
            DataTable DiffIndexPerRow = new DataTable();
            #region Create columns in diff dependent averageindex table
            // Columns are created while handling the first row. An empty raw table therefore
            // yields no columns and no rows, and every average becomes 0/0.
            for (int i = 0; i < RawDataTable.Rows.Count; i++)
            {
                if (i == 0)
                {
                    foreach (DataRow row in QuestionsDataTable.Rows)
                    {
                        DiffIndexPerRow.Columns.Add(new DataColumn("iaverage_" + Convert.ToString(row["FrequencyColumnName"]), typeof(string)));
                    }
                }
                DataRow newrow = DiffIndexPerRow.NewRow();
                foreach (DataRow row in QuestionsDataTable.Rows)
                {
                    newrow["iaverage_" + (string)row["FrequencyColumnName"]] = Convert.ToDouble(RawDataTable.Rows[i][(string)row["FrequencyColumnName"]]);
                }
                DiffIndexPerRow.Rows.Add(newrow);
            }
            #endregion
            foreach (DataRow row in QuestionsDataTable.Rows)
            {
                double Teller = 0;
                double Noemer = 0;
                string freqColumname = (string)row["FrequencyColumnName"];
                for (int i = 0; i < DiffIndexPerRow.Rows.Count; i++)
                {
                    // The numerator uses the same row index in both tables; the copy has exactly
                    // one row per raw row, in the same order.
                    Teller += Convert.ToDouble(DiffIndexPerRow.Rows[i]["iaverage_" + freqColumname]) * Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
                    Noemer += Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
                }
                // With values 3 and 5 and weights 1 and 3, the average is (3 + 15) / 4 = 4.5,
                // stored as "4.5" or "4.50". A zero total weight gives a non-finite value.
                double averageIndex = Teller / Noemer;
                if (frequencydecimals == 2)
                    row["AverageIndex"] = Math.Round(averageIndex, 2).ToString("#0.00");
                else
                    row["AverageIndex"] = Math.Round(averageIndex, 1).ToString("#0.0");
            }
            return QuestionsDataTable;
        }

        /// <summary>
        /// Builds one FrequencyTurfData per raw row, carrying the used items' frequency values and
        /// the row weight. It does not depend on the per-respondent step.
        /// </summary>
        public List<FrequencyTurfData> GetDataForFrequencyTurf()
        {
            List<FrequencyTurfData> TurfDataList = new List<FrequencyTurfData>();
            DataRow[] QuestionsToBeUsed = QuestionsDataTable.Select("DontUse=0", "Fixed, ColumnName");
            for (int i = 0; i < RawDataTable.Rows.Count; i++)
            {
                // Values are in the same item order as the bit positions in GetDataForTurf.
                double[] values = new double[QuestionsToBeUsed.Length];
                int itemNr = -1;
                foreach (DataRow row in QuestionsToBeUsed)
                {
                    itemNr += 1;
                    string columnName = (string)row["FrequencyColumnName"];
                    values[itemNr] = Convert.ToDouble(RawDataTable.Rows[i][columnName]);
                }
                TurfDataList.Add(new FrequencyTurfData(values, Convert.ToDouble(RawDataTable.Rows[i]["weight"])));
            }
            return TurfDataList;
        }
    }
}
