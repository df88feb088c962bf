/*
 * Base class for scanners that turn a Redemption folder into a list of typed records, with
 * abstract InitColumns returning column indexes and LoadRecord converting an object row. The
 * helpers read one cell of such a row and fall back to a default (null, false, DateTime.MinValue,
 * 0 or an empty string) when the cell does not hold the expected type.
 */
using System;
using System.Collections.Generic;
using Redemption;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Utilities;
using System.Data;
using System.Text;

namespace CrmSynchAddIn.Scanners
{
    internal abstract class FolderScanBase<T>
    {
        protected RDOFolder Folder;
        protected RDOSession Session;
        protected string StoreId;

        public abstract List<T> Scan(RDOFolder folder, DateTime cutoffDate);
        public abstract List<T> ScanItems(RDOFolder folder, DateTime cutoffDate);

        protected abstract int[] InitColumns();
        protected abstract T LoadRecord(Object[] row);

        public string GetStringValue(object[] row, int column)
        {
            if (!(row[column] is string)) return null;

            // Text is trimmed, and text that is empty after trimming is reported as null, the same
            // as a missing value.
            string term = Convert.ToString(row[column]).Trim();

            return (String.IsNullOrEmpty(term) ? null : term);
        }

        public bool GetBoolValue(object[] row, int column)
        {
            if (!(row[column] is bool)) return false;

            return (Convert.ToBoolean(row[column]));
        }

        public DateTime GetDateValue(object[] row, int column, bool raw = false)
        {
            if (!(row[column] is DateTime)) return DateTime.MinValue;

            DateTime date = Convert.ToDateTime(row[column]);

            // Dates in year 4500 or later, or at MinValue, become MinValue. When raw is true, the
            // value is marked as UTC without being changed. Otherwise it goes through ToLocalTime,
            // which treats an Unspecified kind as UTC, and is marked as Local.
            return (date.Year >= 4500 || date <= DateTime.MinValue) ?
                DateTime.MinValue :
                (raw == true ? DateTime.SpecifyKind(date, DateTimeKind.Utc) : DateTime.SpecifyKind(date.ToLocalTime(), DateTimeKind.Local));
        }

        public int GetIntValue(object[] row, int column)
        {
            if (!(row[column] is Int32)) return 0;

            return Convert.ToInt32(row[column]);
        }

        public string GetBinValue(object[] row, int column)
        {
            if (!(row[column] is object[])) return "";

            return Utils.BinaryToHexString(row[column] as object[]);
        }

        public string GetEncodedValue(object[] row, int column)
        {
            if ( !(row[column] is object[])) return "";

            object[] ascii_text = row[column] as object[];

            // Each element must be a boxed byte, since a boxed value of another numeric type makes
            // the cast throw. The resulting bytes are decoded as UTF-8.
            byte[] result = new byte[ascii_text.Length];

            for (int i = 0; i < ascii_text.Length; i++)
            {
                result[i] = (byte)ascii_text[i];
            }

            return Encoding.UTF8.GetString(result);
        }
    }
}
