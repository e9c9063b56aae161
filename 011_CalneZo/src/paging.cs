/*
 * Applies from/limit paging on top of an OleDbDataReader while counting every row. Callers loop on
 * dbRecord instead of reader.Read, then report the paging values together with the total count.
 */
using System.Data.OleDb;

#pragma warning disable IDE1006

namespace CalneZo
{
    public class Paging
    {
        /// <summary>
        /// from is the 1-based first row to return; a limit of -1 means no limit.
        /// </summary>
        public int from= 1;
        public int limit= -1;
        private int count = 0;
        private bool _firstread = true;
        private int _from = 1;
        private int _limit = -1;

        public void validate()
        {
            if (from < 1) 
                from = 1;
            // A limit of 0, or anything below -1, is treated as no limit.
            if (limit < -1 || limit == 0) 
                limit = -1;
        }

        public int dbGetRecordCount()
        {
            return count;
        }

        /// <summary>
        /// The first call copies from and limit into private fields, so later changes to the public
        /// fields do not affect a read that is already running. Example with from 3 and limit 2:
        /// the first call skips rows 1 and 2 and returns row 3, and the next call returns row 4.
        /// </summary>
        public bool dbRecord(ref OleDbDataReader reader)
        {
            bool bRes = false;

            if (_firstread)
            {
                _firstread = false;
                _from = from;
                _limit = limit;
            }

            if (_from > 1)
            {
                while (_from > 1)
                {
                    bRes = reader.Read();
                    if (bRes) count++;

                    if (bRes == false)
                        break;
                    _from--;
                }
                _from = 0;
                if (bRes) bRes = reader.Read();
                if (bRes) count++;
                if (bRes && _limit > 0) _limit--;

                if (bRes == false)
                    _limit = 0;

                return bRes;
            }
            if (_limit == -1)
            {
                bRes = reader.Read();
                if (bRes) count++;
            }
            else if (_limit >= 0)
            {
                if (_limit-- > 0)
                {
                    bRes = reader.Read();
                    if (bRes)
                        count++;
                    return bRes;
                }
                // Once the limit is used up, this call reads the remaining rows only to count them
                // and returns false, so dbGetRecordCount reports the total row count after the
                // loop.
                while (reader.Read())
                {
                    count++;
                }
            }
            return bRes;
        }

        public GenericResponse dbGetCustomInfoPagin(int recordcount)
        {
            return new GenericResponse() { from = this.from, limit = this.limit, recordcount = recordcount };
        }

        public GenericResponse dbGetInfoPagin()
        {
            return new GenericResponse() { from = this.@from, limit = this.limit, recordcount = this.dbGetRecordCount() };
        }
    }
}
