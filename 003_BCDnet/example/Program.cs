// Example of BCD.net: reads codes with CBScanner as the device console's scan lines arrive on
// standard input (see the README), switches the first code's symbology off, then captures an
// image, runs the image stream and closes the scanner.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using BCD.net;

static class ScanExample
{
    static void Main()
    {
        CBScanner scanner = new CBScanner();
        scanner.Enable(true);
        Console.WriteLine("model: " + scanner.GetModelName() + ", serial: " + scanner.GetModelSerialNumber());
        scanner.TriggerEnable(false);
        Console.WriteLine("trigger enabled: " + scanner.IsTriggerEnabled());
        scanner.TriggerEnable(true);
        int reads = 0;
        scanner.OnScanned += (data, nLen, barType, err) =>
        {
            Console.WriteLine("read: {0}, {1}, {2}, err {3}", data, nLen, scanner.GetBarTypeString((uint)barType), err);
            if (++reads == 1)
            {
                scanner.EnableBarcode(barType, false);
                Console.WriteLine(scanner.GetBarTypeString((uint)barType) + " switched off: scan it again, then another kind");
            }
            else
            {
                Application.Exit();
            }
        };
        Console.WriteLine("scan a code");
        Application.Run();

        scanner.CaptureImage();
        using (Bitmap image = scanner.GetImageBitmap())
        {
            image.Save("capture.png", ImageFormat.Png);
            Console.WriteLine("image: capture.png, {0}x{1}", image.Width, image.Height);
        }
        scanner.ImageStreamInit();
        Console.WriteLine("stream: start {0}, read {1}, stop {2}", scanner.ImageStreamStart(), scanner.ImageStreamRead(), scanner.ImageStreamStop());
        scanner.Close();
        Console.WriteLine("closed");
    }
}
