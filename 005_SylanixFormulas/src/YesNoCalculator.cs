/*
 * Holds a respondent table with a "weight" column and a question table naming one answer column
 * per row in "ColumnName". GetReach writes each question's weighted yes percentage back onto its
 * question row. GetDataForTurf packs each respondent's answers into TurfCalculator.TurfData
 * bitmasks for the TURF methods.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Sylanix.Formulas
{
    public class YesNoCalculator
    {
        private DataTable rawData;
        private DataTable questionData;

        public DataTable RawDataTable
        {
            get { return rawData; }
            set { rawData = value; }
        }

        public DataTable QuestionsDataTable
        {
            get { return questionData; }
            set { questionData = value; }
        }

        public YesNoCalculator(DataTable rawDataTable, DataTable questionsDataTable)
        {
            RawDataTable = rawDataTable;
            QuestionsDataTable = questionsDataTable;
        }

        /// <summary>
        /// The column named resultFieldName must already exist on the question table. The same
        /// table is modified in place and returned.
        /// </summary>
        public DataTable GetReach(string resultFieldName = "Result")
        {

            foreach (DataRow questionRow in QuestionsDataTable.Rows)
            {
                double tempReach = 0;
                double tempSurfSum = 0;
                
                string fieldName = (string)questionRow["ColumnName"];

                for (int i = 0; i < RawDataTable.Rows.Count; i++)
                {
                    tempReach += Convert.ToDouble(RawDataTable.Rows[i][fieldName]) * Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
                    tempSurfSum += Convert.ToDouble(RawDataTable.Rows[i]["weight"]);
                }
                // Weighted mean times 100. For example, answers 1 and 0 with weights 2 and 1 give
                // 100 * 2 / 3 ≈ 66.67.
                double result = 100 * (tempReach / tempSurfSum);
                questionRow[resultFieldName] = result;
            }
            return QuestionsDataTable;
        }

        public List<TurfCalculator.TurfData> GetDataForTurf()
        {
            List<TurfCalculator.TurfData> returnList = new List<TurfCalculator.TurfData>();
            // Filtering out DontUse rows and ordering by Fixed, then ColumnName, fixes each
            // question's bit position. TurfCalculator expects the fixed questions in the bits
            // above the product bits.
            DataRow[] qRows = QuestionsDataTable.Select("DontUse=0", "Fixed, ColumnName");
            for (int respondentIndex = 0; respondentIndex < RawDataTable.Rows.Count; respondentIndex++)
            {
                long tempReponses = 0;
                    
                int questionIndex = -1;
                foreach (DataRow questionRow in qRows)
                {
                    questionIndex++;
                    string fieldName = (string)questionRow["ColumnName"];
                    // Only a value of exactly 1 sets the question's bit. Any other value is
                    // treated as no.
                    if (Convert.ToInt32(RawDataTable.Rows[respondentIndex][fieldName]) == 1)
                        tempReponses |= 1L << questionIndex;
                }
                // A weightTurf of -1 makes TurfCalculator count reach with the respondent's own
                // weight.
                returnList.Add(new TurfCalculator.TurfData(tempReponses, Convert.ToDouble(RawDataTable.Rows[respondentIndex]["weight"]), -1));
            }

            return returnList;
        }

    }

}
