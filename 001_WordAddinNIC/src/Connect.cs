/*
 * Connects a Word COM add-in to its ribbon and forwards button clicks to a
 * NumberInCircle.MainForm. Word calls OnConnection first, which keeps the Application object in
 * the static app field. GetCustomUI then returns the ribbon XML, and Ribbon_Load keeps the ribbon
 * and builds the MainForm from a folder found through the add-in's registry entry. The controls
 * stay disabled until StartAddin gets MainForm's permission, sets enableCtrls and addinStarted,
 * and makes Word ask the get callbacks again. The static enVersion flag picks the thread culture,
 * the help file name and, through that culture, the AddinStrings texts; OnDisconnection releases
 * the MainForm if one was made.
 */
using System;
using System.Diagnostics;
using System.Resources;
using System.Drawing;
using System.Runtime.InteropServices;
using Extensibility;
using Microsoft.Win32;
using Microsoft.Office.Interop.Word;
using System.Windows.Forms;
using System.Globalization;
using System.Threading;
using System.IO;
using NumberInCircle;

namespace WordAddin_NIC
{
	/// <summary>
	///   The object for implementing an Add-in.
	/// </summary>
	[ProgId("WordAddin_NIC.Connect"), Guid("C1590DA6-2C72-42F2-ABBC-6079D5C680C9")]
	public class Connect : Extensibility.IDTExtensibility2, Office.IRibbonExtensibility
	{
		/// <summary>Implements the constructor for the Add-in object.
		///   Place your initialization code within this method.</summary>
		public Connect()
		{
		}

		/// <summary>Implements the OnConnection method of the IDTExtensibility2 interface.
		///   Receives notification that the Add-in is being loaded.</summary>
		/// <param term='application'>
		///   Root object of the host application.
		/// </param>
		/// <param term='connectMode'>
		///   Describes how the Add-in is being loaded.
		/// </param>
		/// <param term='addInInst'>
		///   Object representing this Add-in.
		/// </param>
		/// <seealso class='IDTExtensibility2' />
		public void OnConnection(object application, Extensibility.ext_ConnectMode connectMode, object addInInst, ref Array custom)
		{
			// Word passes its root object untyped, so a host other than Word fails here with an
			// InvalidCastException. The field is public and static, so other classes can reach the
			// same Application.
			app = (Microsoft.Office.Interop.Word.Application)application;
		}

		public string GetCustomUI(string ribbonID)
		{
			
			// The UI culture must be set before Word reads the ribbon. AddinStrings passes a null
			// culture to its ResourceManager, which then uses the thread's UI culture, so
			// supertips and messages shown later on this thread follow the same choice.
			if (enVersion)
			{
				Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
			}
			else
			{
				Thread.CurrentThread.CurrentUICulture = new CultureInfo("zh-CN");
			}
			return Resource1.RibbonNIC;
		}

		private void SetCulture()
		{
			if (enVersion)
			{
				Thread.CurrentThread.CurrentUICulture = new CultureInfo("en-US");
			}
			else
			{
				Thread.CurrentThread.CurrentUICulture = new CultureInfo("zh-CN");
			}
		}

		/// <summary>
		/// Each thread has its own UI culture, so resource lookups on another thread need that
		/// thread set through this overload.
		/// </summary>
		private void SetCulture(ref Thread t)
		{

			if (enVersion)
			{
				t.CurrentUICulture = new CultureInfo("en-US");
			}
			else
			{
				t.CurrentUICulture = new CultureInfo("zh-CN");
			}
		}

		private void OpenHelp()
		{
			// The help PDF sits directly in the NIC folder: with a folder of C:\NIC, the English
			// build opens C:\NIC\NIC_en_Help.pdf. If the registry lookup gives an empty string,
			// the path becomes \NIC_Help.pdf, rooted at the current drive.
			string nicDir = GetNICdirFromRegistry();
			string docFile = enVersion ? "\\NIC_en_Help.pdf" : "\\NIC_Help.pdf";
			string file = nicDir + docFile;
			if (File.Exists(file))
			{
				// Starting a document path hands it to the shell, which opens it with the program
				// registered for PDF files.
				Process.Start(file);
			}
			else
			{
				String s = AddinStrings.msgHelpDocNotFound + "\r\n" + file;
				MessageBox.Show(s, NumberInCircle.My.Resources.TadStrings.msgInfoWPS, MessageBoxButtons.OK, MessageBoxIcon.Information);
			}
		}

		private void OpenVideo()
		{
			try
			{
				// Any failure to hand the page to the browser is shown as a message rather than
				// thrown back into Word's ribbon callback.
				System.Diagnostics.Process.Start("https://www.vendor.example/prod_nic/ch/videos/tutorials.html");
			}
			catch (System.Exception e)
			{
				System.Windows.Forms.MessageBox.Show(e.Message, AddinStrings.msgExcept, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		//开发相关链接
		private void OpenHyperLink4IntroTAD()
		{
			try
			{
				System.Diagnostics.Process.Start("https://www.vendor.example/prod_nic/ch/resources/intro_tad.asp");
			}
			catch (System.Exception e)
			{
				System.Windows.Forms.MessageBox.Show(e.Message, AddinStrings.msgExcept, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		private void OpenHyperLink4IntroPWS()
		{
			try
			{
				System.Diagnostics.Process.Start("https://www.vendor.example/prod_nic/ch/resources/intro_pws.asp");
			}
			catch (System.Exception e)
			{
				System.Windows.Forms.MessageBox.Show(e.Message, AddinStrings.msgExcept, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		private void OpenHyperLink4IntroTMK()
		{
			try
			{
				System.Diagnostics.Process.Start("https://www.vendor.example/prod_nic/ch/resources/intro_tmk.asp");
			}
			catch (System.Exception e)
			{
				System.Windows.Forms.MessageBox.Show(e.Message, AddinStrings.msgExcept, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}

		private void InitAddin()
		{
			try
			{
				// Settings live in a version-named folder under the user's roaming application
				// data.
				String applicationFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
				string cfgFolder = System.IO.Path.Combine(applicationFolder, "QuateVia\\NumberInCircle", "2.2.8.0");
				string nicDir = GetNICdirFromRegistry();
				// MainForm is given the ribbon, so this must run after Ribbon_Load has stored it.
				// If anything here throws, mf stays null and only a message is shown.
				mf = new MainForm(nicDir, cfgFolder, false, app, ribbon);
			}
			catch (System.Exception e)
			{
				MessageBox.Show(e.Message);
			}
		}

		private void ToggleEnabled4Ctrls()
		{
			// Invalidate makes Word call every get callback again, which is how the new
			// enableCtrls value reaches the buttons.
			ribbon.Invalidate();
		}

		// 启动加载项
		private void StartAddin()
		{
			// A second start only informs the user; the MainForm is not prepared twice.
			if (addinStarted)
			{
				MessageBox.Show(AddinStrings.msgAddinAlreadyStarted, NumberInCircle.My.Resources.TadStrings.msgPromptWord, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			try
			{
				// RegTryAddin decides whether the ribbon may be used. When it refuses, the
				// controls stay disabled and the start button stays visible, so the user can try
				// again.
				mf.RegTryAddin();
				if (mf.ribbonUseAllowed == true)
				{
					mf.PrepareAddin();
					enableCtrls = true;
					ToggleEnabled4Ctrls();
					addinStarted = true;
					// Refreshes the start button so RibbonControl_GetVisible, now seeing
					// addinStarted, hides it.
					ribbon.InvalidateControl("rbStartAddin");
				}
			}
			catch (System.Exception e)
			{
				MessageBox.Show(e.Message);
			}
		}

		//返回上一级的路径
		private string GetParentPath(string path)
		{
			// Cuts at the last backslash: C:\NIC\addin gives C:\NIC. A path without a backslash
			// makes LastIndexOf return -1, and Substring then throws.
			int p = path.LastIndexOf("\\");
			return path.Substring(0, p);
		}

		//从 HKEY_CURRENT_USER 中读取加载项的 AddinUrl 获取 NIC 所在目录
		private string GetNICdirFromRegistry()
		{
			Microsoft.Win32.RegistryKey subkey;
			
			try
			{
				// OpenSubKey returns null for a missing key, so a missing level before the last
				// makes the next call throw, and the catch turns that into an empty string. A
				// missing last level is caught by the null test below. The keys are opened
				// read-only.
				subkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software")
					.OpenSubKey("Microsoft")
					.OpenSubKey("Office")
					.OpenSubKey("Word")
					.OpenSubKey("Addins")
					.OpenSubKey("WordAddin_NIC.Connect");
			}
			catch (System.Exception)
			{
				return "";
			}
			if (subkey == null)
			{
				return "";
			}
			// A key without an AddinUrl value makes GetValue return null, and the exception from
			// ToString reaches the caller.
			String nicAddinUrl = subkey.GetValue("AddinUrl").ToString();
			subkey.Close();
			if (nicAddinUrl.StartsWith("file:///"))
			{
				nicAddinUrl = nicAddinUrl.Substring("file:///".Length);
			}
			nicAddinUrl = nicAddinUrl.Replace("/", "\\");
			int i;
			// Two steps up drop the file name and the folder holding it: C:\NIC\addin\x.dll gives
			// C:\NIC, the NIC folder.
			for (i = 0; i < 2; i++)
			{
				nicAddinUrl = GetParentPath(nicAddinUrl);
			}
			return nicAddinUrl;
		}

		private void StartTAD()
		{
			System.Diagnostics.Process p = new System.Diagnostics.Process();
			string nicDir = GetNICdirFromRegistry();
			// An empty folder means the add-in's registry key could not be read, and the user is
			// told so with the msgTadAlreadyUnhooked text.
			if (nicDir == "")
			{
				MessageBox.Show(AddinStrings.msgTadAlreadyUnhooked, NumberInCircle.My.Resources.TadStrings.msgExceptionWord, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			String nicPath = nicDir + "\\NumberInCircle.exe";
			if (!File.Exists(nicPath))
			{
				MessageBox.Show(AddinStrings.msgTadFailed2Start + "\r\n" + AddinStrings.msgTadFailed2StartCause + "\r\n" + nicPath, NumberInCircle.My.Resources.TadStrings.msgExceptionWord, MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			p.StartInfo.FileName = nicPath.Replace('\\', Path.DirectorySeparatorChar);
			p.StartInfo.UseShellExecute = false;
			p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
			p.StartInfo.Arguments = "AddinWord";
			// Dispose frees only this Process object's handle; the started program keeps running.
			p.Start();
			p.Dispose();
		}

		public static Microsoft.Office.Interop.Word.Application app;

		/// <summary>
		/// Read by RibbonControl_GetEnabled for every control; false until StartAddin succeeds.
		/// </summary>
		private bool enableCtrls;
		private Office.IRibbonUI ribbon;
		public Bitmap RibbonControl_GetImage(Office.IRibbonControl rc)
		{
			// Ids not listed get null, which gives the control no image from this callback.
			// Several ids share one bitmap.
			switch (rc.Id)
			{
				case "sbTAD__btn":
					return Resource1.CircledNumber_32;
				case "rbSetup":
					return Resource1.Setup;
				case "rbTAD":
					return Resource1.CircledNumber_32;
				case "rbStartAddin":
					return Resource1.Exit_32;
				case "rbInsertCircledNum":     
					return Resource1.Para_CircledNum;
				case "rbInsertFootNote":
					return Resource1.InsertFootNote_16;
				case "rbInsertEndNote":
					return Resource1.InsertFootNote_16;
				case "rbSortCircledNumFN":
					return Resource1.Notes_SortNotes;
				case "rbSortCircledNumEN":
					return Resource1.Notes_SortNotes;
				case "rbSortSeqNum":
					return Resource1.Notes_SortNotes;
				case "mnuSelected":
					return Resource1.Selected;
				case "rbToggleFieldCodes":
					return Resource1.z_switch;
				case "rbNoteDel":
					return Resource1.DelFootNote_16;
				case "rbNoteJump":
					return Resource1.Notes_NoteJump;
				case "rbIntroTAD":
					return Resource1.z_main_func;
				case "rbIntroPWS":
					return Resource1.pws_icon_32;
				case "rbIntroTMK":
					return Resource1.tmk_32;
			}
			return null;
		}

		/// <summary>
		/// There is one flag for all controls: every control using this callback is enabled or
		/// disabled together, whatever its id.
		/// </summary>
		public bool RibbonControl_GetEnabled(Office.IRibbonControl rc)
		{
			return enableCtrls;
		}

		public string RibbonControl_GetSupertip(Office.IRibbonControl rc)
		{
			// Ids not listed get an empty supertip.
			switch (rc.Id)
			{
				case "rbInsertCircledNum":
					return AddinStrings.tttInsertCircledNum;       //"插入已存储的圆圈序号";
				case "rbInsertFootNote":
					return AddinStrings.tttInsertFootnote;          //"插入脚注";
				case "rbInsertEndNote":
					return AddinStrings.tttInsertEndnote;           //"插入尾注";
				case "rbSortCircledNumFN":
					return AddinStrings.tttSortFntCircledNum;       //"按照序号顺序重新排列脚注";
				case "rbSortCircledNumEN":
					return AddinStrings.tttSortEntCircledNum;       //"按照序号顺序重新排列尾注";
				case "rbSortSeqNum":
					return AddinStrings.tttSortSeqCircledNum;      //"按照序号顺序重新排列脚注或尾注"
				case "grpMainFuncs__btn":
					return AddinStrings.tttGrpMainFuncsDL;
				case "rbToggleFieldCodes":
					return AddinStrings.tttToggleFieldCodes;        //"显示域代码"
				case "rbNoteDel":
					return AddinStrings.tttDelNote;                 //"删除当前光标处的脚注或尾注"
				case "rbNoteJump":
					return AddinStrings.tttNoteJump;                //"在脚注区和正文区之间跳转"
				case "rbIntroTAD":
					return AddinStrings.tttIntroTAD;
				case "rbIntroPWS":
					return AddinStrings.tttIntroPWS;
				case "rbIntroTMK":
					return AddinStrings.tttIntroTMK;
			}
			return "";
		}

		public bool RibbonControl_GetVisible(Office.IRibbonControl rc)
		{
			// Only the start button can be hidden, once the add-in has started; every other
			// control stays visible.
			switch(rc.Id)
				{
				case "rbStartAddin":
					return !addinStarted;
			}
			return true;
		}

		/// <summary>
		/// Most cases call into mf, which exists only if InitAddin succeeded during Ribbon_Load.
		/// Ids not listed do nothing, and two ids both lead to StartAddin.
		/// </summary>
		public void RibbonButton_OnAction(Office.IRibbonControl rb)
		{
			switch (rb.Id)
			{
				case "sbTAD__btn":
					StartAddin();
					break;
				case "rbStartAddin":
					StartAddin();
					break;
				case "rbSetup":
					mf.AddinShowSetupForm();
					break;
				case "rbVideo":
					OpenVideo();
					break;
				case "rbDoc":
					OpenHelp();
					break;
				case "rbReg":
					mf.AddinRegisterTAD();
					break;
				case "rbAbout":
					mf.AddinShowAboutForm(addinStarted);
					break;
				case "rbTAD":
					StartTAD();
					break;
				case "rbInsertCircledNum":
					mf.AddinInsertCircledNum();
					break;
				case "rbInsertFootNote":
					mf.AddinInsertFootNote();
					break;
				case "rbInsertEndNote":
					mf.AddinInsertEndNote();
					break;
				case "rbSortCircledNumFN":
					mf.AddinSortFntCircledNumbers();
					break;
				case "rbSortCircledNumEN":
					mf.AddinSortEntCircledNumbers();
					break;
				case "rbSortSeqNum":
					mf.AddinSortSeqCircledNumbers();
					break;
				case "grpMainFuncs__btn":
					mf.AddinCircledNumOptions();
					break;
				case "rbToggleFieldCodes":
					mf.AddinToggleFieldCodes();
					break;
				case "rbNoteDel":
					mf.AddinNoteDel();
					break;
				case "rbNoteJump":
					mf.AddinNoteJump();
					break;
				case "rbIntroTAD":
					OpenHyperLink4IntroTAD();
					break;
				case "rbIntroPWS":
					OpenHyperLink4IntroPWS();
					break;
				case "rbIntroTMK":
					OpenHyperLink4IntroTMK();
					break;
			}
		}
		/// <summary>
		/// Set only by a successful StartAddin; nothing in this class clears it for the rest of the
		/// session.
		/// </summary>
		bool addinStarted;
		/// <summary>
		/// Null until InitAddin builds it in Ribbon_Load.
		/// </summary>
		NumberInCircle.MainForm mf;

		/// <summary>
		/// False selects zh-CN and NIC_Help.pdf; true selects en-US and NIC_en_Help.pdf.
		/// </summary>
		internal static bool enVersion = false; //英文版

		public void Ribbon_Load(Office.IRibbonUI ribbon)
		{
			// The ribbon must be stored before InitAddin runs, because MainForm is given it and
			// StartAddin calls Invalidate on it.
			this.ribbon = ribbon;
			InitAddin();
		}

		/// <summary>Implements the OnDisconnection method of the IDTExtensibility2 interface.
		///   Receives notification that the Add-in is being unloaded.</summary>
		/// <param term='disconnectMode'>
		///   Describes how the Add-in is being unloaded.
		/// </param>
		/// <param term='custom'>
		///   Array of parameters that are host application specific.
		/// </param>
		/// <seealso class='IDTExtensibility2' />
		public void OnDisconnection(Extensibility.ext_DisconnectMode disconnectMode, ref System.Array custom)
		{
			if (mf == null) return; // the form was never made: init failed or the ribbon never loaded
			// DisposeAddin runs before Dispose, so the add-in side is released while the form
			// still exists.
			mf.DisposeAddin();
			mf.Dispose();
		}
				
		/// <summary>Implements the OnAddInsUpdate method of the IDTExtensibility2 interface.
		///   Receives notification that the collection of Add-ins has changed.</summary>
		/// <param term='custom'>
		///   Array of parameters that are host application specific.
		/// </param>
		/// <seealso class='IDTExtensibility2' />		
		public void OnAddInsUpdate(ref System.Array custom)
		{
		}
				
		/// <summary>Implements the OnStartupComplete method of the IDTExtensibility2 interface.
		///   Receives notification that the host application has completed loading.</summary>
		/// <param term='custom'>
		///   Array of parameters that are host application specific.
		/// </param>
		/// <seealso class='IDTExtensibility2' />
		public void OnStartupComplete(ref System.Array custom)
		{
			// Controls stay disabled once Word has finished loading; only StartAddin turns them
			// on.
			enableCtrls = false;
		}
		
		/// <summary>Implements the OnBeginShutdown method of the IDTExtensibility2 interface.
		///   Receives notification that the host application is being unloaded.</summary>
		/// <param term='custom'>
		///   Array of parameters that are host application specific.
		/// </param>
		/// <seealso class='IDTExtensibility2' />
		public void OnBeginShutdown(ref System.Array custom)
		{
		}

	}
}
