/*
 * Tests three static helpers. A typed DataTable must survive a Base64 round trip with its column
 * types and nulls intact. The connected check must agree with the machine's network interfaces.
 * SetFocusApi must hand back the previously focused handle.
 */
using System;
using System.Data;
using System.Linq;
using System.Net.NetworkInformation;
using VelmeNex.StrataFrame.Tools;
using VelmeNex.StrataFrame.UI.Rendering;
using Xunit;

namespace VelmeNexStrataFrameUI.Tests;

public class ToolsTests
{
    [Fact]
    public void DataTableWithTypedColumnsAndNullsRoundTripsThroughBase64()
    {
        var table = new DataTable();
        table.Columns.Add("id", typeof(int));
        table.Columns.Add("name", typeof(string));
        table.Columns.Add("when", typeof(DateTime));
        table.Rows.Add(1, "one", new DateTime(2026, 1, 2));
        // The second row holds nulls in both the string and DateTime columns, so the test checks
        // that nulls survive for more than one column type.
        table.Rows.Add(2, DBNull.Value, DBNull.Value);

        var copy = HttpBasics.Base64ToDataTable(HttpBasics.DataTableToBase64(table));

        // The copy comes back named "Base64", even though the source table was created without a
        // name.
        Assert.Equal("Base64", copy.TableName);
        Assert.Equal(typeof(int), copy.Columns["id"].DataType);
        Assert.Equal(typeof(DateTime), copy.Columns["when"].DataType);
        Assert.Equal(new DateTime(2026, 1, 2), copy.Rows[0]["when"]);
        Assert.True(copy.Rows[1].IsNull("name"));
        Assert.True(copy.Rows[1].IsNull("when"));
    }

    [Fact]
    public void ConnectedStateFollowsTheMachinesInterfaces()
    {
        // The expected value uses the same rule: any interface that is up and is not loopback.
        bool expected = NetworkInterface.GetAllNetworkInterfaces()
            .Any(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback);
        Assert.Equal(expected, HttpBasics.IsConnectedToInternet());
    }

    [Fact]
    public void SetFocusApiReturnsTheWindowFocusedBefore()
    {
        // The first call focuses 41, so the second call should return 41 as the window focused
        // before it.
        StrataRenderingBasics.SetFocusApi(new IntPtr(41));
        Assert.Equal(new IntPtr(41), StrataRenderingBasics.SetFocusApi(new IntPtr(42)));
    }
}
