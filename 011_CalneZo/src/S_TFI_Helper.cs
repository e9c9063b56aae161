/*
 * Turns one database row describing a signing or validation circuit into SignCircuitStep entries
 * appended to a list owned by the caller; the list is never cleared. When the row carries circuit
 * data (NBPTR_TFI not null), it fills a first step and possibly a second one with holder code,
 * names and a date converted with FromJulian. Otherwise it adds nbSteps blank steps. The
 * validation flag only chooses whether each step's action is validate or sign. The reader must
 * already be positioned on a row that exposes the columns read here.
 */
using System.Collections.Generic;
using System.Data.OleDb;

namespace CalneZo
{
    /// <summary>
    /// One entry of a circuit as built by GetCircuit. rank is its order in the circuit, and alone,
    /// when true, keeps GetCircuit from adding a second step.
    /// </summary>
    public class SignCircuitStep
    {
        public string holdercode { get; set; }
        public string firstname { get; set; }
        public string lastname { get; set; }
        public System.DateTime? date { get; set; }
        public Action action { get; set; }
        public int rank { get; set; }
        public bool alone { get; set; }
    }

    public class S_TFI_Helper
    {
        /// <summary>
        /// nbSteps caps how many steps are produced, and checkAlone decides whether the ALONE
        /// column is read at all.
        /// </summary>
        public static void GetCircuit(OleDbDataReader reader, bool validation, int nbSteps, List<SignCircuitStep> steps, bool checkAlone)
        {
            if (reader["NBPTR_TFI"] != System.DBNull.Value)
            {
                // The paraph flag counts as set when the trimmed PARAPH_SEAL_TFI text starts with
                // any character other than '\0' or '?'. A null or empty value leaves it false.
                bool paraph = false;
                int r2 = reader.GetInteger("RAN_TFI");
                if (reader["PARAPH_SEAL_TFI"] != System.DBNull.Value)
                {
                    string val = reader["PARAPH_SEAL_TFI"].ToString().Trim();
                    if (val.Length > 0)
                    {
                        if (val[0] == '\0' || val[0] == '?')
                        {
                            paraph = false;
                        }
                        else
                        {
                            paraph = true;
                        }
                    }
                }

                SignCircuitStep step1 = new SignCircuitStep
                {
                    action = validation ? Action.validate : Action.sign,
                    rank = 1
                };

                if (reader["S1A_TFI"] != System.DBNull.Value)
                {
                    // With RAN_TFI equal to 0 and no paraph, the first step listed is the
                    // PNA/N2/P2 holder with rank 2; otherwise it is the S1A/N1/P1 holder with rank
                    // 1. Example: RAN_TFI 0 and PARAPH_SEAL_TFI "?" give rank 2 with the PNA_TFI
                    // holder.
                    if (r2 == 0 && !paraph)
                    {
                        step1.rank = 2;
                        step1.holdercode = reader["PNA_TFI"].ToString().Trim();
                        if (reader["N2"] != System.DBNull.Value)
                        {
                            step1.lastname = reader["N2"].ToString().Trim();
                        }

                        if (reader["P2"] != System.DBNull.Value)
                        {
                            step1.firstname = reader["P2"].ToString().Trim();
                        }
                    }
                    else
                    {
                        step1.holdercode = reader["S1A_TFI"].ToString().Trim();
                        if (reader["N1"] != System.DBNull.Value)
                        {
                            step1.lastname = reader["N1"].ToString().Trim();
                        }

                        if (reader["P1"] != System.DBNull.Value)
                        {
                            step1.firstname = reader["P1"].ToString().Trim();
                        }
                    }

                    // A zero S1D_TFI means no date, so date stays null. Otherwise S1T_TFI supplies
                    // the time part for FromJulian.
                    int sdate = reader.GetInteger("S1D_TFI");
                    if (sdate != 0)
                    {
                        int stime = reader.GetInteger("S1T_TFI");
                        System.DateTime? baseDate = default(System.DateTime);
                        step1.date = baseDate.FromJulian(sdate, stime);
                    }

                    // ALONE is read only when checkAlone is true, so a query without that column
                    // works with checkAlone false.
                    step1.alone = checkAlone ? reader.GetInteger("ALONE") == 1 : false;
                }

                // step1 is added whenever NBPTR_TFI is not null, even when nbSteps is 0. If
                // S1A_TFI is null, only action and rank 1 are set.
                steps.Add(step1);

                // The second step's rank is the opposite of the first's, so the two ranks are
                // always 1 and 2 in some order.
                if (nbSteps > 1 && !step1.alone)
                {
                    SignCircuitStep step2 = new SignCircuitStep
                    {
                        action = validation ? Action.validate : Action.sign,
                        rank = step1.rank == 2 ? 1 : 2
                    };

                    int sdate = reader.GetInteger("S2D_TFI");
                    // The holder and date of step2 are filled only when S2D_TFI is nonzero and
                    // PNA_TFI is present. Otherwise step2 is still added, carrying only action and
                    // rank.
                    if (sdate != 0 && reader["PNA_TFI"] != System.DBNull.Value)
                    {
                        step2.holdercode = reader["PNA_TFI"].ToString().Trim();
                        if (reader["N2"] != System.DBNull.Value)
                        {
                            step2.lastname = reader["N2"].ToString().Trim();
                        }

                        if (reader["P2"] != System.DBNull.Value)
                        {
                            step2.firstname = reader["P2"].ToString().Trim();
                        }

                        int stime = reader.GetInteger("S2T_TFI");
                        System.DateTime? baseDate = default(System.DateTime);
                        step2.date = baseDate.FromJulian(sdate, stime);
                    }

                    steps.Add(step2);
                }
            }
            else
            {
                // Without circuit data, blank steps are ranked 1 to nbSteps. A zero or negative
                // nbSteps adds nothing.
                for (int i = 1; i <= nbSteps; ++i)
                {
                    SignCircuitStep step = new SignCircuitStep
                    {
                        action = validation ? Action.validate : Action.sign,
                        rank = i
                    };

                    steps.Add(step);
                }
            }
        }
    }
}
