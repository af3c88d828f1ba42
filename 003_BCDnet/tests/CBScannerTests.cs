/*
 * Checks CBScanner against lines sent with DeviceCommand: a scan line must come back through
 * OnScanned on this thread once its messages are pumped. The first test traces the arguments for a
 * good read and a misread, then checks that disabling a symbology drops its reads. The second
 * checks every pixel of a captured image.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using BCD.net;
using Xunit;

public class CBScannerTests
{
    // The device console's exported function stands for the terminal.
    [DllImport("coredll")]
    private static extern void DeviceCommand(string line);

    // Runs this thread's messages, as a program's message loop would, until done.
    private static void Pump(Func<bool> done)
    {
        // A read has ten seconds to arrive before the test fails.
        DateTime limit = DateTime.Now.AddSeconds(10);
        while (!done())
        {
            Assert.True(DateTime.Now < limit, "no read arrived");
            Application.DoEvents();
            Thread.Sleep(10);
        }
    }

    [Fact]
    public void ReadsReachOnScannedUnlessTheirSymbologyIsOff()
    {
        CBScanner scanner = new CBScanner();
        List<string> reads = new List<string>();
        scanner.OnScanned += (data, nLen, barType, err) => reads.Add(data + " " + nLen + " " + barType + " " + err);
        scanner.Enable(true);
        // Data of 13 digits with type 7 should come back as "4901234567894 13 7 0": 13 is its
        // character count and err 0 marks a good read.
        DeviceCommand("scan 4901234567894 7");
        Pump(() => reads.Count == 1);
        Assert.Equal("4901234567894 13 7 0", reads[0]);
        Assert.Equal("EAN-13", scanner.GetBarTypeString(7));
        DeviceCommand("misread");
        Pump(() => reads.Count == 2);
        Assert.EndsWith(" 1", reads[1]);

        scanner.EnableBarcode(7, false);
        DeviceCommand("scan 4901234567894 7");
        DeviceCommand("scan 12345670 8");
        Pump(() => reads.Count == 3);
        // The pause and extra pump give a late read of the disabled type-7 code time to show up,
        // so the next assert proves only the type-8 read arrived.
        Thread.Sleep(200);
        Application.DoEvents();
        Assert.Equal(new[] { "12345670 8 8 0" }, reads.GetRange(2, reads.Count - 2));
        scanner.Close();
    }

    [Fact]
    public void CapturedImageIsThePictureInFrontOfTheReader()
    {
        CBScanner scanner = new CBScanner();
        Assert.True(scanner.CaptureImage());
        using (System.Drawing.Bitmap image = scanner.GetImageBitmap())
        {
            // Every pixel must equal one uniform gray, compared as ARGB integers.
            for (int y = 0; y < image.Height; y++)
                for (int x = 0; x < image.Width; x++)
                    Assert.Equal(System.Drawing.Color.FromArgb(0x80, 0x80, 0x80).ToArgb(), image.GetPixel(x, y).ToArgb());
        }
        scanner.Close();
    }
}
