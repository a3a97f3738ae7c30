/*
 * Converts a DataTable to Base64 text and back, and asks wininet.dll whether Windows reports an
 * internet connection. DataTableToBase64 writes the table as XML with its schema and encodes it as
 * UTF-8 then Base64. Base64ToDataTable reverses those steps in the opposite order.
 */
using System.Runtime.InteropServices;
using System.Data;
using System.IO;
using System.Text;

namespace VelmeNex.StrataFrame.Tools
{
    public class HttpBasics
    {
        /// <summary>
        /// Retrieves the connected state of the local system.
        /// </summary>
        [DllImport("wininet.dll")]
        private static extern bool InternetGetConnectedState(out int Description, int ReservedValue);

        public static DataTable Base64ToDataTable(string base64)
        {
            // Convert from string
            DataSet dataSet = new DataSet();
            StringReader reader = new StringReader(Encoding.UTF8.GetString(System.Convert.FromBase64String(base64)));
            dataSet.ReadXml(reader);
            // Only the first table of the rebuilt DataSet is returned.
            return dataSet.Tables[0];
        }
        public static string DataTableToBase64(DataTable content)
        {
            StringBuilder xml = new StringBuilder(1024);
            StringWriter writer = new StringWriter(xml);

            // Make sure the data table as a name.
            if (string.IsNullOrEmpty(content.TableName))
                content.TableName = "Base64";

            // WriteSchema embeds the column definitions so ReadXml can restore them instead of
            // inferring them.
            content.WriteXml(writer, XmlWriteMode.WriteSchema);

            return System.Convert.ToBase64String(Encoding.UTF8.GetBytes(xml.ToString()));
        }

        public static bool IsConnectedToInternet()
        {
            int Desc;
            // The connection flags in Desc are discarded; only the boolean result is returned.
            return InternetGetConnectedState(out Desc, 0);
        }
    }
}
