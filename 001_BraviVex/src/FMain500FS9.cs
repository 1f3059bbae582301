/*
 * Bridges a USB HID panel to FSUIPC: the form's window receives device messages, decodes each
 * six-byte report into button presses and knob turns, and writes each one as a command and
 * parameter pair to two FSUIPC offsets. Load connects the HID layer and then loops on FSUIPC until
 * it opens or the user cancels. DefWndProc turns WM_REGISTER messages into the plug, read and
 * unplug events by their wParam. The read handler fetches the report and either seeds the knob
 * positions or hands it to ProcessEntry, which sets Commande and Param and calls SetDatas once per
 * command. A registered stop message closes the form, and closing kills processes by name.
 */
using System;
using System.ComponentModel;
using Microsoft.VisualBasic;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace BraviVex
{
    [Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class FMain500FS9 : System.Windows.Forms.Form
    {
        /// <summary>
        /// WM_REGISTER is the one message id that carries device traffic; the four codes below
        /// arrive in its wParam and select the event, while lParam carries the device handle.
        /// </summary>
        const uint WM_REGISTER = 0x80C8;
        const int WM_PLUGGED = 1;
        const int WM_UNPLUGGED = 2;
        const int WM_SETREAD_DATA = 3;
        const int WM_READ_DATA = 4;



            /// <summary>
            /// RegisterWindowMessageA returns the same id to every caller that registers the same
            /// string in the session, so another process can post that id to close this form;
            /// VBByRefStr passes the string as an ANSI buffer by reference.
            /// </summary>
            [DllImport("User32", EntryPoint = "RegisterWindowMessageA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
            public static extern uint RegisterWindowmessage([MarshalAs(UnmanagedType.VBByRefStr)] ref string Msg);
        /// <summary>
        /// Holds designer components; Dispose releases it when disposing is true and it is not
        /// null.
        /// </summary>
        private System.ComponentModel.IContainer components;
        
        [System.Runtime.CompilerServices.AccessedThroughProperty("StatusStrip1")]
        private System.Windows.Forms.StatusStrip _StatusStrip1;
        
        [System.Runtime.CompilerServices.AccessedThroughProperty("LabelFSUIPC")]
        private System.Windows.Forms.ToolStripStatusLabel _LabelFSUIPC;
        
        [System.Runtime.CompilerServices.AccessedThroughProperty("LabelPRIVARAGps")]
        private System.Windows.Forms.ToolStripStatusLabel _LabelPRIVARAGps;
        
        [System.Runtime.CompilerServices.AccessedThroughProperty("Label1")]
        private System.Windows.Forms.Label _Label1;
        
        // the value returned by the call RegisterWindowMessage("Stop_Message")
        private uint WM_STOP_APPLICATION;
        
        /// <summary>
        /// Backing delegate for OnGaugePlugged; DefWndProc raises it only when it is not null.
        /// </summary>
        private FMain500FS9.OnGaugePluggedEventHandler OnGaugePluggedEvent;

        private FMain500FS9.OnGaugeUnPluggedEventHandler OnGaugeUnPluggedEvent;

        private FMain500FS9.OnGaugeChangeEventHandler OnGaugeChangeEvent;

        private FMain500FS9.OnGaugeReadEventHandler OnGaugeReadEvent;

        /// <summary>
        /// Kept from construction, but FMain500FS9_OnGaugeRead allocates its own six-byte array for
        /// each read.
        /// </summary>
        private byte[] zrBuffer;
        
        /// <summary>
        /// Commande and Param are written to the simulator together on each SetDatas call; only the
        /// values current at that call are sent.
        /// </summary>
        private FSUIPC.Offset<int> Commande;

        private FSUIPC.Offset<int> Param;

        /// <summary>
        /// Each latch is true while its button bit stays set, so a held button sends its command
        /// once per press; clearing the bit rearms it. S5Locked and S9Locked have no matching
        /// branch in ProcessEntry.
        /// </summary>
        private bool S1Locked;

        private bool S2Locked;
        
        private bool S3Locked;
        
        private bool S4Locked;
        
        private bool S5Locked;
        
        private bool S6Locked;
        
        private bool S7Locked;
        
        private bool S8Locked;
        
        private bool S9Locked;
        
        private bool S10Locked;
        
        private bool S11Locked;
        
        private bool S12Locked;
        
        private bool S13Locked;
        
        /// <summary>
        /// Last seen value of report byte 5 (knob 2); ProcessEntry compares the next report against
        /// it to find the turn direction.
        /// </summary>
        private byte zrGroup;
        
        /// <summary>
        /// Last seen value of report byte 4 (knob 1), used the same way as zrGroup.
        /// </summary>
        private byte zrPage;
        
        /// <summary>
        /// True until the first report after plugging; that report only seeds zrPage and zrGroup
        /// and sends nothing.
        /// </summary>
        private bool FirstConnexion;

        public FMain500FS9()
        {
            // Handlers are wired before InitializeComponent runs, so the Load handler is already
            // attached when the form is first shown.
            Load += new System.EventHandler(FMain500FS9_Load);
            OnGaugePlugged += new FMain500FS9.OnGaugePluggedEventHandler(FMain500FS9_OnGaugePlugged);
            OnGaugeRead += new FMain500FS9.OnGaugeReadEventHandler(FMain500FS9_OnGaugeRead);
            OnGaugeUnPlugged += new FMain500FS9.OnGaugeUnPluggedEventHandler(FMain500FS9_OnGaugeUnPlugged);
            FormClosing += new System.Windows.Forms.FormClosingEventHandler(FMain500FS9_FormClosing);

            string StopMessage = "Stop_Message";

            // The id is fetched once here; DefWndProc compares every incoming message against it.
            WM_STOP_APPLICATION = FMain500FS9.RegisterWindowmessage(ref StopMessage);

            // This buffer is not read. Each report uses its own fresh array instead.
            zrBuffer = new byte[6];

            // Both offsets are created before any report can arrive, since ProcessEntry writes to
            // them without checks.
            Commande = new FSUIPC.Offset<int>(0x3110);
            Param = new FSUIPC.Offset<int>(0x3114);

            S1Locked = false;
            S2Locked = false;
            S3Locked = false;
            S4Locked = false;
            S5Locked = false;
            S6Locked = false;
            S7Locked = false;
            S8Locked = false;
            S9Locked = false;
            S10Locked = false;
            S11Locked = false;
            S12Locked = false;
            S13Locked = false;
            // Starting true means the first report seeds the knob values instead of being read as
            // a turn from zero.
            FirstConnexion = true;

            // Cet appel est requis par le Concepteur Windows Forms.
            InitializeComponent();
        }

        public event FMain500FS9.OnGaugePluggedEventHandler OnGaugePlugged
        {
            // Synchronized add and remove lock on the form instance, so concurrent subscriptions
            // cannot lose a handler.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                OnGaugePluggedEvent += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                OnGaugePluggedEvent -= value;
            }
        }

        public event FMain500FS9.OnGaugeUnPluggedEventHandler OnGaugeUnPlugged
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                OnGaugeUnPluggedEvent += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                OnGaugeUnPluggedEvent -= value;
            }
        }

        public event FMain500FS9.OnGaugeChangeEventHandler OnGaugeChange
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                OnGaugeChangeEvent += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                OnGaugeChangeEvent -= value;
            }
        }

        public event FMain500FS9.OnGaugeReadEventHandler OnGaugeRead
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add
            {
                OnGaugeReadEvent += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove
            {
                OnGaugeReadEvent -= value;
            }
        }

        /// <summary>
        /// DefWndProc (The windows procedure for our form)
        /// We override this member so that we can handle custom messages from the HID Cache.
        /// </summary>
        protected override void DefWndProc(ref System.Windows.Forms.Message m)
        {
            // Device messages are consumed here and return early without reaching the base
            // procedure; a wParam code outside the four cases is dropped silently.
            if (m.Msg == WM_REGISTER)
            {
                switch (m.WParam.ToInt32()) // wParam replaces the VB 6 Integer parameter
                {
                    case WM_PLUGGED:
                        // lParam is the device handle, passed on to the handler, which filters by
                        // vendor and product id.
                        if (OnGaugePluggedEvent != null) OnGaugePluggedEvent(m.LParam.ToInt32());
                        break;
                    case WM_SETREAD_DATA:
                        if (OnGaugeChangeEvent != null) OnGaugeChangeEvent(m.LParam.ToInt32());
                        break;
                    case WM_UNPLUGGED:
                        if (OnGaugeUnPluggedEvent != null) OnGaugeUnPluggedEvent(m.LParam.ToInt32());
                        break;
                    case WM_READ_DATA:
                        if (OnGaugeReadEvent != null) OnGaugeReadEvent(m.LParam.ToInt32());
                        break;
                }
                // Returning skips base.DefWndProc so default processing never sees these custom
                // messages.
                return;
            }

            // The stop message still reaches the base procedure after Close is requested.
            if (m.Msg == WM_STOP_APPLICATION)
            {
                this.Close();
            }
            base.DefWndProc(ref m);
        }

        private void FMain500FS9_Load(object sender, System.EventArgs e)
        {
            // The window handle is given to the HID layer; the device messages handled in
            // DefWndProc are delivered to this window. If hidConnect fails, only a message box is
            // shown and Init_FS9 still runs.
            if (!HIDInterface.hidConnect(this.Handle.ToInt32()))
            {
                Interaction.MsgBox("McHid.dll not found", MsgBoxStyle.Critical, null);
            }
            Init_FS9();
        }

        public void EndProcess()
        {
        }
        /// <summary>
        ///  InitFS9 
        ///  Connect to FS9 through FSUIPC functions
        /// </summary>
        public void Init_FS9()
        {
            bool FS9ConnectionFailure = true;
            // Loops until Open succeeds or the user cancels; each failed attempt shows the message
            // box again, so the loop blocks Load until one of them happens.
            while (FS9ConnectionFailure)
            {
                try
                {

                    // Open throws when no connection can be made, which lands in the catch and
                    // asks the user whether to retry.
                    FSUIPC.FSUIPCConnection.Open();
                    this.LabelFSUIPC.Text = "FS9: connected";

                    // Cleared only after Open returned, so the label and the flag reflect a real
                    // connection.
                    FS9ConnectionFailure = false;
                }
                catch (Exception)
                {
                    if (Interaction.MsgBox("Please, check if Flight Simulator is running.\n\r" + "If FS is running, please check if FSUIPC is properly installed before trying to connect again.\n\r" + "Click on Retry to go on, or Cancel to close PRIVARA500FS9", MsgBoxStyle.Critical | MsgBoxStyle.YesNo | MsgBoxStyle.OkCancel, null) == MsgBoxResult.Cancel)
                    {
                        // Close is requested and the flag cleared so the loop ends; Load still
                        // returns normally afterwards.
                        this.Close();
                        FS9ConnectionFailure = false;
                    }
                }
            }
        }

        /// <summary>
        ///  SetdAtas;
        ///  Update datas with FSUIPC library functions
        /// </summary>
        public void SetDatas()
        {
            try
            {
                // Process sends the current Commande and Param values; since both are overwritten
                // before each call, every command in a report needs its own call.
                FSUIPC.FSUIPCConnection.Process();
            }
            catch (FSUIPC.FSUIPCException ex)
            {
                // Only a failed send to the simulator closes the program, once: later sends of the
                // same report find the form closed. Any other FSUIPC error is cleared, and that
                // command is lost without notice.
                if (ex.FSUIPCErrorCode == FSUIPC.FSUIPCError.FSUIPC_ERR_SENDMSG && !this.IsDisposed)
                {
                    Interaction.MsgBox("Connection with Flight Simulator lost !\r\n" + "This program is about to close.\n\r" + "If FS is still running, please save your flight and\r\nrestart FS and PRIVARA500FS9", MsgBoxStyle.Exclamation, "Warning");
                    this.Close();
                }
            }

        }
        // Vendors / Products.
        // PRIVARA500 0x0D59/0x0141  

        private void FMain500FS9_OnGaugePlugged(int DeviceHandle)
        {
            // Only the device with vendor 0x0D59 and product 0x141 is handled; any other plugged
            // device is ignored.
            if (((HIDInterface.hidGetVendorID(DeviceHandle) == 0x0D59) && (HIDInterface.hidGetProductID(DeviceHandle) == 0x141)))
            {
                // PRIVARA GPS 500
                    this.LabelPRIVARAGps.Text = "PRIVARA500 : connected";
                    // Read notification is turned on only for this device, and the unplug handler
                    // turns it off again.
                    HIDInterface.hidSetReadNotify(DeviceHandle, true);
            }
        }

        private void FMain500FS9_OnGaugeRead(int DeviceHandle)
        {
            // A fresh six-byte array for every report; byte 0 is not used by ProcessEntry, bytes 1
            // to 3 carry buttons, bytes 4 and 5 the two knobs.
            byte[] zrData = new byte[6];
            // PRIVARA GPS 500
            if ((HIDInterface.hidGetVendorID(DeviceHandle) == 0x0D59) && (HIDInterface.hidGetProductID(DeviceHandle) == 0x141))
            {
                // Passing the first element by reference hands the read the start of the array,
                // which it fills from index 0.
                HIDInterface.hidRead(DeviceHandle, ref zrData[0]);
                if (!FirstConnexion)
                    ProcessEntry(zrData);
                else
                {
                    // on initialise le status des 2 tournants avec les valeurs courantes
                    FirstConnexion = false;
                    // Seeding both knobs from the live report keeps the first real report from
                    // being read as a large turn.
                    zrGroup = zrData[5];
                    zrPage = zrData[4];
                }
            }
        }

        private void FMain500FS9_OnGaugeUnPlugged(int DeviceHandle)
        {
            //' PRIVARA GPS 500
             if ((HIDInterface.hidGetVendorID(DeviceHandle) == 0x0D59) && (HIDInterface.hidGetProductID(DeviceHandle) == 0x141))
             {
                    this.LabelPRIVARAGps.Text="BraviVex : not connected";
                    // Read notifications are turned off for the device that was removed.
                    // FirstConnexion is set again, so the first report after replugging seeds
                    // the knob positions anew.
                    HIDInterface.hidSetReadNotify(DeviceHandle, false);
                    // Resetting here makes the next plug start with a seeding read, as at startup.
                    FirstConnexion = true;
             }
        }

        /// <summary>
        ///  ProcessEntry
        ///  Process datas received from HIDCache
        /// </summary>
        /// 	
        public void ProcessEntry(byte[] Buffer)
        {
            //'Boutons
            //'----------------
            //' Bouton B0
            //' --------
            if ((Buffer[1] & 0x1) == 0x1)
            {
                // Latched button pattern used for most bits: with S1Locked false and bit 0 of byte
                // 1 set, the command is sent and the latch set; later reports with the bit still
                // set send nothing until a report clears it.
                if (!S1Locked)
                {
                    // Param is set to zero with every latched command; it is never given another
                    // value in this class.
                    Commande.Value = 66616;
                    Param.Value = 0;
                    S1Locked = true;
                    // Called inside the branch so this command goes out before a later button
                    // overwrites Commande in the same report.
                    SetDatas();
                }
               
            }
            else
            {
                S1Locked = false;
            }

            //' Bouton B1
            //' ---------
            
            if ((Buffer[1] & 0x2) == 0x2)
            {
                if (!S2Locked)
                {
                    Commande.Value = 66615;
                    Param.Value = 0;
                    S2Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S2Locked = false;
            }

            //' Bouton B2
            //' --------
           
            if ((Buffer[1] & 0x4) == 0x4)
            {
                if (!S3Locked)
                {
                    Commande.Value = 66617;
                    Param.Value = 0;
                    S3Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S3Locked = false;
            }
            //' Bouton B3
            //' --------
           
            if ((Buffer[1] & 0x8) == 0x8)
            {
                if (!S4Locked)
                {
                    Commande.Value = 66618;
                    Param.Value = 0;
                    S4Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S4Locked = false;
            }
            //' Bouton B4
            if ((Buffer[1] & 0x10) == 0x10)
            {
                // Bit 0x10 is not latched: every report sends one of two commands, 66621 while the
                // bit is set and 66622 while it is clear. Param keeps its last value, which is
                // zero.
                Commande.Value = 66621;
               
            }
            else
            {
                Commande.Value = 66622;
            }
            // Runs for every report, whether or not the button changed.
            SetDatas();
            //' ---------
          

            //' Bouton B5
            //' ---------
           
            if ((Buffer[1] & 0x20) == 0x20)
            {
                if (!S6Locked)
                {
                    Commande.Value = 66623;
                    Param.Value = 0;
                    S6Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S6Locked = false;
            }

            //' Bouton B6
            //' ---------

            if ((Buffer[1] & 0x40) == 0x40)
            {
                if (!S7Locked)
                {
                    Commande.Value = 66604;
                    Param.Value = 0;
                    S7Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S7Locked = false;
            }

            //' Bouton B7
            //' ---------
          
            if ((Buffer[1] & 0x80) == 0x80)
            {
                if (!S8Locked)
                {
                    Commande.Value = 66605;
                    Param.Value = 0;
                    S8Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S8Locked = false;
            }

            //' Bouton B8
            //' ---------
            if ((Buffer[2] & 0x1) == 0x1)
            {
                // Bit 0x1 of byte 2 follows the same unlatched pattern: 66607 while set, 66608
                // while clear, sent on every report.
                Commande.Value = 66607;
              
            }
            else
            {
                Commande.Value = 66608;
            }
            SetDatas();
            //' ---------

            //' Bouton B9
            //' ---------
            
            if ((Buffer[2] & 0x2) == 0x2)
            {
                if (!S10Locked)
                {
                    Commande.Value = 66609;
                    Param.Value = 0;
                    S10Locked = true;
                    SetDatas();
                }
              
            }
            else
            {
                S10Locked = false;
            }

            // ' Bouton B10
            //' ---------
           
            if ((Buffer[2] & 0x4) == 0x4)
            {
                if (!S11Locked)
                {
                    Commande.Value = 66611;
                    Param.Value = 0;
                    S11Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S11Locked = false;
            }

            //' Bouton B11
            //' ---------

            if ((Buffer[2] & 0x8) == 0x8)
            {
                if (!S12Locked)
                {
                    Commande.Value = 66612;
                    Param.Value = 0;
                    S12Locked = true;
                    SetDatas();
                }
               
            }
            else
            {
                S12Locked = false;
            }

            //' Bouton B12
            //' ---------

            if ((Buffer[3] & 0x1) == 0x1)
            {
                // The last button lives in byte 3, bit 0x1; the other bits of byte 3 are not
                // tested.
                if (!S13Locked)
                {
                    Commande.Value = 66624;
                    Param.Value = 0;
                    S13Locked = true;
                    SetDatas();
                }
                
            }
            else
            {
                S13Locked = false;
            }

            //' ---------

            //'Tournants
            //'$$$$$$$$$$$$$$$$
            //' Tournant 1
            //' ----------

            if (Buffer[4] != zrPage)
            {
                // Byte values wrap, so a step from 255 to 0 counts as forward and from 0 to 255 as
                // backward. Example: zrPage 255, new 0 takes this branch; zrPage 0, new 255 takes
                // the else branch. A jump of several steps, say 10 to 13, still sends a single
                // command.
                if ((Buffer[4] > zrPage && !(Buffer[4] == 255 && zrPage == 0)) || (Buffer[4] == 0 && zrPage == 255))
                {
                    Commande.Value = 66627;
                   
                }
                else if (Buffer[4] < zrPage || (Buffer[4] == 255 && zrPage == 0))
                {
                    Commande.Value = 66628;
                    
                }
                // Stored before sending, so the next report compares against this value whether or
                // not the send succeeded.
                zrPage = Buffer[4];
                SetDatas();
            }
            //' Tournant 2
            //' ----------
           
            if (Buffer[5] != zrGroup)
            {
                // Same wrap rule as knob 1, applied to byte 5 and zrGroup: 66625 for forward,
                // 66626 for backward.
                if ((Buffer[5] > zrGroup && !(Buffer[5] == 255 && zrGroup == 0)) || (Buffer[5] == 0 && zrGroup == 255))
                {
                    Commande.Value = 66625;
                   
                }
                else if (Buffer[5] < zrGroup || (Buffer[5] == 255 && zrGroup == 0))
                {
                    Commande.Value = 66626;
                    
                }
                // Updated before SetDatas, for the same reason as zrPage.
                zrGroup = Buffer[5];
                SetDatas();
            }
            //'--------------------------------------

        }

        /// <summary>
        /// Each event passes the device handle taken from lParam of the WM_REGISTER message.
        /// </summary>
        public delegate void OnGaugePluggedEventHandler(int DeviceHandle);
        
        public delegate void OnGaugeUnPluggedEventHandler(int DeviceHandle);
        
        public delegate void OnGaugeChangeEventHandler(int DeviceHandle);
        
        public delegate void OnGaugeReadEventHandler(int DeviceHandle);

        private void FMain500FS9_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // Every running process whose name matches is killed as the form closes; a process
            // that cannot be killed throws out of this handler.
            foreach (System.Diagnostics.Process zrProc in System.Diagnostics.Process.GetProcesses())
            {
                if (zrProc.ProcessName == "USBFSUIPCTRC500")
                {
                    zrProc.Kill();
                }
            }
        }
    }
}
