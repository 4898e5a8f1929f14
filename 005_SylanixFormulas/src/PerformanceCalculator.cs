/*
 * Computes weighted survey statistics from a raw table that has one row per respondent and a
 * "weight" column, driven by a questions table whose rows name the answer columns. The top-box and
 * average methods write their results into the questions table's rows and return that same table.
 * The two TURF methods build one record per respondent instead, covering only questions with
 * DontUse=0, ordered by Fixed and then ColumnName. Both tables are set by the constructor and read
 * by every method.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Sylanix.Formulas
{
  public class PerformanceCalculator
  {
    public DataTable RawDataTable { get; set; }
    public DataTable QuestionsDataTable { get; set; }

    public PerformanceCalculator(DataTable rawDataTable, DataTable questionsDataTable)
    {
      RawDataTable = rawDataTable;
      QuestionsDataTable = questionsDataTable;
    }

    /// <summary>
    /// The direction comes from the box values: if boxAValue is not greater than boxBValue, lower
    /// ratings count as better. With boxA=1 and boxB=2, a rating of 1 gives top1=1 and top2=1, a
    /// rating of 2 gives 0 and 1, and a rating of 3 gives 0 and 0.
    /// </summary>
    public DataTable GetTopBox1And2(int boxAValue, int boxBValue, string resultFieldName = "Result")
    {
      bool lowtohigh = true;
      if (boxAValue > boxBValue)
        lowtohigh = false;
      DataTable topBoxPerRow = new DataTable();
      //yes and no columns
      for (int i = 0; i < RawDataTable.Rows.Count; i++)
      {
        // Columns are added only while the first raw row is being handled, so an empty raw table
        // leaves this per-row table without columns.
        if (i == 0)
          foreach (DataRow question in QuestionsDataTable.Rows)
          {
            topBoxPerRow.Columns.Add(new DataColumn("itop1_" + Convert.ToString(question["ColumnName"]), typeof(string)));
            topBoxPerRow.Columns.Add(new DataColumn("itop2_" + Convert.ToString(question["ColumnName"]), typeof(string)));
          }
        DataRow topBoxRow = topBoxPerRow.NewRow();
        foreach (DataRow question in QuestionsDataTable.Rows)
        {
          string questioncolumn = (string)question["ColumnName"];
          // A rating inside box A sets both flags, so top2 always includes top1.
          if ((lowtohigh && Convert.ToInt32(RawDataTable.Rows[i][questioncolumn]) <= boxAValue) || (!lowtohigh && Convert.ToInt32(RawDataTable.Rows[i][questioncolumn]) >= boxAValue))
          {
            topBoxRow["itop1_" + (string)question["ColumnName"]] = 1;
            topBoxRow["itop2_" + (string)question["ColumnName"]] = 1;
          }
          else
          {
            if (Convert.ToInt32(RawDataTable.Rows[i][questioncolumn]) == boxBValue)
            {
              topBoxRow["itop1_" + (string)question["ColumnName"]] = 0;
              topBoxRow["itop2_" + (string)question["ColumnName"]] = 1;
            }
            else
            {
              topBoxRow["itop1_" + (string)question["ColumnName"]] = 0;
              topBoxRow["itop2_" + (string)question["ColumnName"]] = 0;
            }
          }
        }
        topBoxPerRow.Rows.Add(topBoxRow);
      }
      foreach (DataRow question in QuestionsDataTable.Rows)
      {
        double t1i = 0;
        double t2i = 0;
        double tw = 0;
        string questionColumnName = (string)question["ColumnName"];
        for (int i = 0; i < topBoxPerRow.Rows.Count; i++)
        {
          // Row i of the flag table matches raw row i, because the rows were added in the same
          // order.
          t1i += Convert.ToDouble(topBoxPerRow.Rows[i]["itop1_" + questionColumnName]) * Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
          t2i += Convert.ToDouble(topBoxPerRow.Rows[i]["itop2_" + questionColumnName]) * Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
          tw += Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
        }
        //calculate topbox 1 and 2
        double wt1i = ((100.0 * (t1i / tw)));
        question[resultFieldName + "Top1"] = Math.Round(wt1i, 0);
        double wt2i = ((100.0 * (t2i / tw)));
        question[resultFieldName + "Top2"] = Math.Round(wt2i, 0);
      }
      return QuestionsDataTable;
    }

    /// <summary>
    /// Stores the weighted mean of each question's FrequencyColumnName values in AverageIndex,
    /// without rounding. With weights 1 and 3 and values 2 and 4, the result is (2+12)/4 = 3.5.
    /// </summary>
    public DataTable GetAverageIndex()
    {
      DataTable indexPerRow = new DataTable();
      for (int i = 0; i < RawDataTable.Rows.Count; i++)
      {
        if (i == 0)
        {
          foreach (DataRow question in QuestionsDataTable.Rows)
          {
            indexPerRow.Columns.Add(new DataColumn("iaverage_" + Convert.ToString(question["FrequencyColumnName"]), typeof(string)));
          }
        }
        DataRow indexRow = indexPerRow.NewRow();
        foreach (DataRow question in QuestionsDataTable.Rows)
        {
          indexRow["iaverage_" + (string)question["FrequencyColumnName"]] = Convert.ToDouble(RawDataTable.Rows[i][(string)question["FrequencyColumnName"]]);
        }
        indexPerRow.Rows.Add(indexRow);
      }
      foreach (DataRow question in QuestionsDataTable.Rows)
      {
        double ti = 0;
        double tw = 0;
        string questionColumnName = (string)question["FrequencyColumnName"];
        for (int i = 0; i < indexPerRow.Rows.Count; i++)
        {
          ti += Convert.ToDouble(indexPerRow.Rows[i]["iaverage_" + questionColumnName]) * Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
          tw += Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
        }
        double wti = (ti / tw);
        question["AverageIndex"] = wti;
      }
      return QuestionsDataTable;
    }

    /// <summary>
    /// When topBox is 2 the threshold is boxBValue; any other topBox uses boxAValue.
    /// </summary>
    public List<TurfCalculator.TurfData> GetDataForTurf(int topBox, int boxAValue, int boxBValue)
    {
      int topBoxValue = 0;
      if (topBox == 2)
        topBoxValue = boxBValue;
      else
        topBoxValue = boxAValue;
      List<TurfCalculator.TurfData> ret = new List<TurfCalculator.TurfData>();
      // GetDataForFrequencyTurf uses the same filter and sort, so bit positions here match the
      // value indexes there.
      DataRow[] usedQuestions = QuestionsDataTable.Select("DontUse=0", "Fixed, ColumnName");
      for (int i = 0; i < RawDataTable.Rows.Count; i++)
      {
        long curbits = 0;
        int curid = -1;
        foreach (DataRow question in usedQuestions)
        {
          // curid is each question's position in usedQuestions and becomes its bit index. If a
          // respondent hits on the first and third questions, curbits is binary 101, which is 5.
          curid += 1;
          string questionCol = (string)question["ColumnName"];
          // When boxAValue equals boxBValue, the ">=" branch is taken.
          if (boxAValue < boxBValue)
          {
            if (Convert.ToInt32(RawDataTable.Rows[i][questionCol]) <= topBoxValue)
              curbits = curbits | (1L << curid);
          }
          else
          {
            if (Convert.ToInt32(RawDataTable.Rows[i][questionCol]) >= topBoxValue)
              curbits = curbits | (1L << curid);
          }
        }
        ret.Add(new TurfCalculator.TurfData(curbits, Convert.ToDouble(RawDataTable.Rows[i]["weight"]), -1));
      }

      return ret;
    }

    public List<TurfCalculator.FrequencyTurfData> GetDataForFrequencyTurf()
    {
      List<TurfCalculator.FrequencyTurfData> ret = new List<TurfCalculator.FrequencyTurfData>();
      DataRow[] usedQuestions = QuestionsDataTable.Select("DontUse=0", "Fixed, ColumnName");
      for (int i = 0; i < RawDataTable.Rows.Count; i++)
      {
        // Each slot holds the raw frequency value of the question at the same position in
        // usedQuestions, and the values are paired with the respondent's weight.
        double[] values = new double[usedQuestions.Length];
        int curid = -1;
        foreach (DataRow question in usedQuestions)
        {
          curid += 1;
          string questionCol = (string)question["FrequencyColumnName"];
          values[curid] = Convert.ToDouble(RawDataTable.Rows[i][questionCol]);
        }
        ret.Add(new TurfCalculator.FrequencyTurfData(values, Convert.ToDouble(RawDataTable.Rows[i]["weight"])));
      }
      return ret;
    }
  }
}
