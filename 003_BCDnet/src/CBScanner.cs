/*
 * Wraps the native BCDCore.dll scanner library in a Component. The constructor opens the device,
 * points its result messages at a private message window and creates a DIB section for images.
 * When that window receives WM_SCANNED, it stores the message's LParam in err.
 * CallScanMsgEventHandle then reads the decoded string, length and bar type from the library and
 * raises OnScanned with err. Settings, lights, trigger and stream calls pass straight through to
 * their native counterparts. CaptureImage fills the image buffer recorded in _bmp, GetImageBitmap
 * turns _hBitmap into a Bitmap, and Close frees the DIB section, closes the library and disposes
 * the window.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using Microsoft.WindowsCE.Forms;
using System.Drawing;
using System.ComponentModel;
namespace BCD.net
{
	/// <summary>
	/// Filled by BcdCreateDIBSection through a pointer, so its field order and types set the layout
	/// the native side writes into; each pointer is paired with a size field.
	/// </summary>
	public struct BmpFormat{
		public unsafe byte *pBitmapFileHeader;
		public uint uBitmapFileHeaderSize;
		public unsafe byte *pBitmapInfoHeader;
		public uint uBitmapInfoHeaderSize;
		public unsafe byte *pRgbQuad;
		public uint uRgbQuadSize;
		public unsafe byte *pImageData;
		public uint uImageDataSize;
	}

	/// <summary>
	/// Signature of OnScanned: data is the decoded text, nLen the length the library reports,
	/// barType the symbology code that GetBarTypeString names, and err the LParam of the scan
	/// message.
	/// </summary>
	public delegate void ScannerEventHandler(string data, uint nLen, int barType, Int64 err);
	
	public class CBScanner: Component{
		#region 定义
		internal const int  WM_USER = 1024;
		/// <summary>
		/// The only message id CScanMsgWnd.WndProc reacts to; messages with any other id go to the
		/// base WndProc without raising OnScanned.
		/// </summary>
		internal const int  WM_SCANNED = 31607;

		/// <summary>
		/// Backing delegate for OnScanned; while it is null, a scan message still reads the string
		/// from the library but nothing is invoked.
		/// </summary>
		private ScannerEventHandler _scanned;
		internal CScanMsgWnd scanMsgWnd;
		/// <summary>
		/// Written by WndProc just before CallScanMsgEventHandle, so it holds the code of the
		/// message being handled; the tests expect 0 for a good read and 1 for a misread.
		/// </summary>
		internal Int64 err;
		/// <summary>
		/// Keeps the pointers BcdCreateDIBSection returned; CaptureImage and ImageStreamRead write
		/// through pImageData, and CaptureImage also records the size.
		/// </summary>
		private BmpFormat _bmp;
		/// <summary>
		/// Handle of the DIB section that GetImageBitmap converts; Close destroys it and sets it to
		/// IntPtr.Zero.
		/// </summary>
		private IntPtr _hBitmap;
		#endregion			
		#region 引用dll文件

		/// <summary>
		/// The wrappers below read each char* result two bytes at a time up to a zero char, since a
		/// C# char is two bytes wide.
		/// </summary>
		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern IntPtr BcdOpen();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdClose();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEnable(bool bEnable);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdSetHWND(IntPtr hWnd);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern bool BcdIsEnabled();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdTrigTurnOn(bool bTurnOn);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdSetTrigTimeout(uint dwMiliseconds);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdSetResultType(uint dwType);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern unsafe char* BcdGetString();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern uint BcdGetLength();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern int BcdGetBarType();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern unsafe char* BcdGetBarTypeString(uint nBarType);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEnableBeep(bool bBeep);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEanbleAutoScan(bool bAutoScan);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEnableVibrator(bool bVibrate);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEnableID(bool bBarID);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdSetSuccessSound(string strSFileName);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdSetFailSound(string strFFileName);

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern unsafe char* BcdGetModelName();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern unsafe char* BcdGetModelSerialNumber();

		[DllImport("BCDCore.dll", SetLastError = true)]
		internal static extern void BcdEnableBarcode(int nBarType, bool bEnable);

		[DllImport("BCDCore.dll")]
		internal static extern unsafe IntPtr BcdCreateDIBSection(BmpFormat* pBmp);

		[DllImport("BCDCore.dll")]
		internal static extern void BcdDestroyDIBSection(IntPtr hBitmap);

		[DllImport("BCDCore.dll")]
		internal static extern unsafe bool BcdGetCaptureImage(byte *pImageBuffer, uint *pImageSize);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern void BcdSetAutoScanInterval(uint dwInterval);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern void BcdSetScanImageMode(int nMode);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdAimerOn(bool enable);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdIlluminationOn(bool enable);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdSetScanLightsMode(int mode);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdImageStreamInit();

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdImageStreamStart();

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdImageStreamStop();

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern unsafe bool BcdImageStreamRead(byte *pImageBuffer, uint *pImageSize);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern void BcdTriggerEnable(bool bTrigger);

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdIsTriggerEnabled();

		[DllImport("BCDCore.dll", SetLastError=true)]
		internal static extern bool BcdEnableALLBarcode(bool bEnable);
		#endregion			
		#region 事件
		/// <summary>
		/// Both accessors are synchronized on the instance, so concurrent adds and removes cannot
		/// drop one another's handlers.
		/// </summary>
		public event ScannerEventHandler OnScanned{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add{
				this._scanned = (ScannerEventHandler) System.Delegate.Combine(this._scanned, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove{
				this._scanned= (ScannerEventHandler) System.Delegate.Remove(this._scanned, value);
			}
		}
		#endregion	
		public unsafe CBScanner(){
			
			// On a new instance scanMsgWnd is still null, so Close runs BcdDestroyDIBSection with
			// a zero handle and BcdClose, then throws at scanMsgWnd.Dispose; the empty catch
			// swallows that and construction continues.
			try{
				this.Close();
				scanMsgWnd.Dispose();
			}catch(System.Exception){
			}
			
			// The window must exist before BcdSetHWND so its handle can be given to the library as
			// the target of scan messages.
			scanMsgWnd = new CScanMsgWnd(this);
			CBScanner.BcdOpen();
			CBScanner.BcdSetResultType(0);
			CBScanner.BcdSetHWND(scanMsgWnd.Hwnd);			
			// bmp is filled by the native call and copied to _bmp so later image calls can reuse
			// its buffer pointers.
			BmpFormat bmp ;
			_hBitmap = CBScanner.BcdCreateDIBSection(&bmp);
			_bmp = bmp;
		}

		~CBScanner(){
		}
		/// <summary>
		/// Only an explicit Dispose closes the device; the finalizer is empty, so an instance that
		/// is never disposed is not closed by the garbage collector.
		/// </summary>
		protected override void Dispose(bool disposing){
			if(disposing){
				this.Close();
			}
			base.Dispose(disposing);
		}
		/// <summary>
		/// The DIB section is freed first, then the library is closed, then the message window that
		/// received scan messages is disposed.
		/// </summary>
		public void Close(){
			BcdDestroyDIBSection(_hBitmap);
			_hBitmap = IntPtr.Zero;
			CBScanner.BcdClose();
			scanMsgWnd.Dispose();
		}
		/// <summary>
		/// Called from WndProc once err is set. It copies the library's current string until a zero
		/// char, giving "" when the first char is zero, then asks for length and bar type
		/// separately; a read of "4901234567894" gives nLen 13. Handlers run on the message
		/// window's thread.
		/// </summary>
		public unsafe void CallScanMsgEventHandle(){
			char* itmp =  CBScanner.BcdGetString();
			string sTmp="";
			while(*itmp != '\0'){
				sTmp +=*itmp++;
			}
			if(_scanned != null){
				_scanned(sTmp, CBScanner.BcdGetLength(), CBScanner.BcdGetBarType(), err);
			}
		}
		public void Enable(bool bEnable){
			CBScanner.BcdEnable(bEnable);
		}
		public void SetHWnd(IntPtr hWnd){
			CBScanner.BcdSetHWND(hWnd);
		}
		public void SetScanTimeOut(uint uTimeOut){
			CBScanner.BcdSetTrigTimeout(uTimeOut);
		}
		public void TriggerTurnOn(bool bTurnOn){
			CBScanner.BcdTrigTurnOn(bTurnOn);
		}
		public void EnableBeep(bool bEnable){
			CBScanner.BcdEnableBeep(bEnable);	
		}
		public void EnableAutoScan(bool bEnable){
			CBScanner.BcdEanbleAutoScan(bEnable);
		}
		/// <summary>
		/// Same zero-terminated copy as CallScanMsgEventHandle; the tests expect code 7 to give
		/// "EAN-13".
		/// </summary>
		public unsafe string GetBarTypeString(uint nBarType){			
			string sTmp="";
			char* itmp = CBScanner.BcdGetBarTypeString(nBarType);
			while(*itmp != '\0'){
				sTmp +=*itmp++;
			}
			return sTmp;
		}
		public void EnableVibrator(bool enable){
			CBScanner.BcdEnableVibrator(enable);
		}
		public void EnableID(bool bBarID){
			CBScanner.BcdEnableID(bBarID);
		}
		public void SetSuccessSound(string strSFileName){
			CBScanner.BcdSetSuccessSound(strSFileName);	
		}
		public void SetFailSound(string strFFileName){
			CBScanner.BcdSetFailSound(strFFileName);	
		}
		public unsafe string GetModelName(){
			string sTmp="";
			char* itmp = CBScanner.BcdGetModelName();
			while(*itmp != '\0'){
				sTmp +=*itmp++;
			}
			return sTmp;
		}
		public unsafe string GetModelSerialNumber(){
			string sTmp="";
			char* itmp = CBScanner.BcdGetModelSerialNumber();
			while(*itmp != '\0'){
				sTmp +=*itmp++;
			}
			return sTmp;
		}
		public void EnableBarcode(int nBarType, bool bEnable){
			CBScanner.BcdEnableBarcode(nBarType, bEnable);
		}
		/// <summary>
		/// Passes the buffer from the constructor, stores the byte count the library writes back in
		/// _bmp.uImageDataSize, and returns the library's success flag; the tests call it before
		/// GetImageBitmap.
		/// </summary>
		public unsafe bool CaptureImage(){
			uint imageDataSize;
			bool bRet=CBScanner.BcdGetCaptureImage(_bmp.pImageData, &imageDataSize);
			_bmp.uImageDataSize = imageDataSize;
			return bRet;			
		}

		public void SetAutoScanInterval(uint dwInterval){
			CBScanner.BcdSetAutoScanInterval(dwInterval);
		}

		public void SetScanImageMode(int nMode){
			CBScanner.BcdSetScanImageMode(nMode);
		}

		public bool AimerOn(bool enable){
			return CBScanner.BcdAimerOn(enable);
		}

		public bool IlluminationOn(bool enable){
			return CBScanner.BcdIlluminationOn(enable);
		}

		public bool SetScanLightsMode(int mode){
			return CBScanner.BcdSetScanLightsMode(mode);
		}

		public void ImageStreamInit(){
			CBScanner.BcdImageStreamInit();
		}

		public bool ImageStreamStart(){
			return CBScanner.BcdImageStreamStart();
		}

		public bool ImageStreamStop(){
			return CBScanner.BcdImageStreamStop();
		}

		/// <summary>
		/// Fills the same buffer as CaptureImage; the size the library reports stays in the local
		/// and _bmp.uImageDataSize is left unchanged.
		/// </summary>
		public unsafe bool ImageStreamRead(){
			uint imageDataSize;
			return CBScanner.BcdImageStreamRead(_bmp.pImageData,&imageDataSize);
		}

		/// <summary>
		/// Builds a new managed Bitmap from _hBitmap each call; the caller disposes it, as the
		/// example's using block does.
		/// </summary>
		public Bitmap GetImageBitmap(){
			return System.Drawing.Image.FromHbitmap(_hBitmap);		
		}      

		public void TriggerEnable(bool bTrigger){
			CBScanner.BcdTriggerEnable(bTrigger);
		}

		public bool IsTriggerEnabled(){
			return CBScanner.BcdIsTriggerEnabled();
		}

		public bool EnableALLBarcode(bool bEnable){
			return CBScanner.BcdEnableALLBarcode(bEnable);
		}

		/// <summary>
		/// Message window whose handle the constructor registers with the library; it forwards
		/// WM_SCANNED into its owning CBScanner.
		/// </summary>
		internal class CScanMsgWnd: MessageWindow{
			private CBScanner _scanclass;
			public CScanMsgWnd(CBScanner scannerClass){
				_scanclass = scannerClass;
			}
			protected override void WndProc(ref Microsoft.WindowsCE.Forms.Message m){
				
				switch(m.Msg){
					case CBScanner.WM_SCANNED:
						// err must be set before the handler call because CallScanMsgEventHandle
						// passes it on; LParam is narrowed to 32 bits first.
						_scanclass.err = m.LParam.ToInt32();
						_scanclass.CallScanMsgEventHandle();
						break;
				}
				// Every message, WM_SCANNED included, also reaches the base handler.
				base.WndProc (ref m);
			}
		}
	}

}
