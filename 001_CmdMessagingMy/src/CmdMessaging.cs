using System;

namespace CmdMessaging.My
{
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ApplicationBase
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        public MyApplication() : 
                base()
        {
        }
    }
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
    {
        [System.Diagnostics.DebuggerHidden()]
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public MyComputer() : 
                base()
        {
        }
    }
}
namespace CmdMessaging
{
    
    public interface IScriptingObserver
    {
        void AddCmdRecord(string sCmdRecord);
    }

    public class CCmdMsg
    {
        
        public byte[] m_buffer = null;
        
        public string m_sFrom = "";
        
        public string m_sTo = "";
        
        public string m_sCmd = "";
        
        public string m_sText = "";
        
        public int m_id = 0;
        
        public CCmdMsg(string sFrom, string sTo, string sCmd, string sText, byte[] buffer, int id = -1)
        {
            this.m_sTo = sTo;
            this.m_sCmd = sCmd;
            this.m_sText = sText;
            this.m_buffer = buffer;
            this.m_sFrom = sFrom;
            if ((id == -1))
            {
                id = CmdMessaging.GetNextCmdId();
            }
            this.m_id = id;
        }
        
        public CCmdMsg(System.IO.BinaryReader br)
        {
            this.m_sFrom = br.ReadString();
            this.m_sTo = br.ReadString();
            this.m_sCmd = br.ReadString();
            this.m_sText = br.ReadString();
            this.m_id = br.ReadInt32();
            if (br.ReadBoolean())
            {
                int size = ((int)(br.BaseStream.Length - br.BaseStream.Position));
                byte[] buffer = new byte[size];
                br.Read(buffer, 0, size);
                this.m_buffer = buffer;
            }
        }
        
        public void WriteToBw(System.IO.BinaryWriter bw)
        {
            bw.Write(this.m_sFrom);
            bw.Write(this.m_sTo);
            bw.Write(this.m_sCmd);
            bw.Write(this.m_sText);
            bw.Write(this.m_id);
            if ((this.m_buffer == null))
            {
                bw.Write(false);
            }
            else
            {
                bw.Write(true);
                bw.Write(this.m_buffer, 0, this.m_buffer.Length);
            }
        }
    }
    
    internal class CFormatter_ScriptCmd : System.Messaging.IMessageFormatter
    {
        [System.Diagnostics.DebuggerNonUserCode()]
        public CFormatter_ScriptCmd() : 
                base()
        {
        }
        
        public object Clone()
        {
            return new CFormatter_ScriptCmd();
        }
        
        public bool CanRead(System.Messaging.Message m)
        {
            return true;
        }
        
        public object Read(System.Messaging.Message m)
        {
            m.BodyStream.Position = 0;
            var br = new System.IO.BinaryReader(m.BodyStream);
            CCmdMsg sc = new CCmdMsg(br);
            return sc;
        }
        
        public void Write(System.Messaging.Message message, object obj)
        {
            System.IO.BinaryWriter bw;
            System.IO.MemoryStream ms;
            CCmdMsg sc = ((CCmdMsg)(obj));
            ms = new System.IO.MemoryStream();
            bw = new System.IO.BinaryWriter(ms);
            sc.WriteToBw(bw);
            message.BodyStream = ms;
        }
    }
    
    internal sealed class local
    {
        
        internal static int g_iNextCmdId = 0;
        
        internal const string k_sCmd_TimeOut = "timeout";
        
        internal const string k_sCmd_Ack = "ack";
        
        internal const string k_sCmd_Ping = "Ping";
        
        internal static int m_idOpenSession = -1;
        
        internal static System.Messaging.MessageQueue g_MessageQueue = new System.Messaging.MessageQueue(".\\private$\\testcommands");
        
        internal static void gAssert(bool bFlag, string sMessage = "")
        {
        }
        
        static local()
        {
            local.g_MessageQueue.Formatter = new CFormatter_ScriptCmd();
        }
    }
    
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    public sealed class modReceiver
    {
        
        internal static string g_sLocalAddress = "";
        
        private static System.Threading.Mutex m_semaphore = new System.Threading.Mutex(false, "MsgQueue");
        
        private static System.Threading.Thread m_Thread;
        
        private static bool m_bThreadRunning = false;
        
        private static System.Collections.Queue m_queueCmdMsgs = new System.Collections.Queue();
        
        public static string GetLocalCmdAddress()
        {
            return g_sLocalAddress;
        }
        
        public static CCmdMsg GetWaitingCmdMsg()
        {
            CCmdMsg cm = null;
            if ((m_Thread == null))
            {
                return null; // nothing to do so return
            }
            // thread is active so syncronize read m_queueCmdMsg
            m_semaphore.WaitOne();
            if ((m_queueCmdMsgs.Count > 0))
            {
                cm = ((CCmdMsg)(m_queueCmdMsgs.Dequeue()));
            }
            m_semaphore.ReleaseMutex();
            return cm;
        }
        
        private static void AddWaitingCmdMsg(CCmdMsg cm)
        {
            // thread is active so syncronize write m_queueCmdMsg
            m_semaphore.WaitOne();
            m_queueCmdMsgs.Enqueue(cm);
            m_semaphore.ReleaseMutex();
        }
        
        public static void StartRecieveing()
        {
            // Only listen for thread if address is set and thread not running
            if ((m_Thread == null))
            {
                if ((g_sLocalAddress == ""))
                {
                    throw new System.Exception("Local address must be set before receving can start.");
                }
                m_bThreadRunning = true;
                m_Thread = new System.Threading.Thread(new System.Threading.ThreadStart(FeedIncommingMessageQueue));
                m_Thread.Start();
            }
        }
        
        public static void SetLocalAddress(string sLocalAddress)
        {
            g_sLocalAddress = sLocalAddress;
        }
        
        public static void StopReceving()
        {
            // Shutdown running thread as required
            if ((m_Thread != null))
            {
                m_bThreadRunning = false;
                m_Thread.Join(); // wait until thread is closed
                m_Thread = null;
            }
        }
        
        private static void FeedIncommingMessageQueue()
        {
            while (m_bThreadRunning)
            {
                CCmdMsg sc = GetNextCmdMsg();
                if ((sc != null))
                {
                    AddWaitingCmdMsg(sc);
                }
            }
        }
        
        public static string GetLocalAddress()
        {
            return g_sLocalAddress;
        }
        
        public static string GetAckFromQueue(ref byte[] bufferAck, ref int idCmdAcked)
        {
            string sAck = null;
            CCmdMsg cm = null;
            // only an ack is taken; another command stays waiting in its place for its reader
            m_semaphore.WaitOne();
            if ((m_queueCmdMsgs.Count > 0) && (((CCmdMsg)(m_queueCmdMsgs.Peek())).m_sCmd == "ack"))
            {
                cm = GetWaitingCmdMsg();
            }
            m_semaphore.ReleaseMutex();
            if ((cm != null))
            {
                if ((cm.m_sCmd == "ack"))
                {
                    idCmdAcked = cm.m_id;
                    sAck = cm.m_sText;
                    bufferAck = cm.m_buffer;
                }
            }
            return sAck;
        }
        
        public static string GetAckFromQueue(int idWaitingForAck, ref byte[] bufferAck)
        {
            string sAck = "";
            int idCmdAcked = -1;
            byte[] tmpAckBuffer = null;
            string sTmpAck = GetAckFromQueue(ref tmpAckBuffer, ref idCmdAcked);
            if ((idCmdAcked == idWaitingForAck))
            {
                sAck = sTmpAck;
                bufferAck = tmpAckBuffer;
            }
            return sAck;
        }
        
        internal static CCmdMsg WaitForNextIncommingCmdMsg(double secsMaxWait, int id = -1)
        {
            CCmdMsg cReadCmdMsg = null;
            DateTime endTime;
            TimeSpan span = new TimeSpan(0, 0, 0, (int)Math.Round(secsMaxWait), (int)Math.Round((secsMaxWait - (int)Math.Round(secsMaxWait)) * 1000));
            endTime = DateTime.Now.Add(span);
            while ((cReadCmdMsg == null))
            {
                // do timeout check
                if ((endTime.CompareTo(DateTime.Now) < 0))
                {
                    cReadCmdMsg = new CCmdMsg("", "", "timeout", "Timed out", null, -1);
                }
                else
                {
                    cReadCmdMsg = GetWaitingCmdMsg();
                    // insert small delay here to avoid excesivly tight loop with no other code running
                    if ((cReadCmdMsg == null))
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                    else
                    {
                        if (!((id == -1)))
                        {
                            if ((cReadCmdMsg.m_id != id))
                            {
                                cReadCmdMsg = null;
                            }
                        }
                    }
                }
            }
            return cReadCmdMsg;
        }
        
        public static void FlushCmdMessageQueue()
        {
            bool bEmpty = false;
            do
            {
                try
                {
                    local.g_MessageQueue.Receive(new TimeSpan(0, 0, 0, 0, 1));
                }
                catch (System.Messaging.MessageQueueException ex)
                {
                    // just ignore this so can stop reading messages!!
                    bEmpty = true;
                }
            }
            while ((bEmpty == false));
        }
        
        private static CCmdMsg GetNextCmdMsg()
        {
            System.Messaging.Message msg;
            CCmdMsg sc = null;
            string sIdPeeked = null;
            while (((sc == null) 
                        & (m_bThreadRunning == true)))
            {
                msg = null;
                try
                {
                    // Wait upto half second before returning to allow shut down to be actioned
                    msg = local.g_MessageQueue.Peek(new TimeSpan(0, 0, 0, 0, 200));
                }
                catch (System.Messaging.MessageQueueException ex)
                {
                    // just do nothing if time out
                }
                
                if ((msg != null))
                {
                    msg.Formatter = new CFormatter_ScriptCmd();
                    sc = ((CCmdMsg)(msg.Body));
                    // check message is for local address - otherwise leave in queue
                    // Under Mono's RabbitMQ a peek holds the head from the other receivers for a
                    // moment, and they see the message behind it. So a message is taken only once
                    // two peeks a moment apart both show it first, and by its id; a receiver that
                    // sees someone else's message waits before peeking again.
                    if ((sc.m_sTo == g_sLocalAddress) & (msg.Id != sIdPeeked))
                    {
                        sIdPeeked = msg.Id;
                        sc = null;
                        System.Threading.Thread.Sleep(50);
                    }
                    else if ((sc.m_sTo == g_sLocalAddress))
                    {
                        local.g_MessageQueue.ReceiveById(msg.Id);
                        if ((sc.m_sCmd == "Ping"))
                        {
                            CmdMessaging.SendAck(sc.m_id, sc.m_sFrom, "", null);
                            sc = null;
                        }
                    }
                    else
                    {
                        sc = null;
                        System.Threading.Thread.Sleep(100);
                    }
                }
            }
            return sc;
        }
    }
    
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    public sealed class CmdMessaging
    {
        
        public const string k_sAddress_Master = "master";
        
        private static int g_iNextCmdId = 0;
        
        private static bool m_bWaitingForAck = false;
        
        internal static int GetNextCmdId()
        {
            g_iNextCmdId = (g_iNextCmdId + 1);
            return g_iNextCmdId;
        }
        public static bool p_bIsWaitingForAck
        { get {
            return m_bWaitingForAck;
        }}
        
        public static void SendAck(int CmdId, string sTarget, string sAckText, byte[] bufferAck)
        {
            SendCmdMsg(new CCmdMsg(modReceiver.g_sLocalAddress, sTarget, "ack", sAckText, bufferAck, CmdId));
        }
        
        public static void SendCmdMsg(CCmdMsg sc)
        {
            local.g_MessageQueue.Send(sc);
        }
        
        public static bool Ping(string sTarget, double secsMaxWait = 5)
        {
            CCmdMsg cm = new CCmdMsg(modReceiver.g_sLocalAddress, sTarget, "Ping", "Ping", null, -1);
            string ack;
            byte[] tmpBuffer = null;
            ack = SendCmdAndWaitForAck(cm, ref tmpBuffer, secsMaxWait);
            return (ack == "");
        }
        
        public static string SendCmdAndWaitForAck(CCmdMsg sc, ref byte[] ackBuffer, double secsMaxWait = 5)
        {
            local.g_MessageQueue.Send(sc);
            m_bWaitingForAck = true;
            int idCmdWaitingForAck = sc.m_id;
            string sAck = "";
            while(true)
            {
                CCmdMsg cmdAck;
                cmdAck = modReceiver.WaitForNextIncommingCmdMsg(secsMaxWait);
                if ((cmdAck.m_sCmd == "timeout"))
                {
                    sAck = "Timed out waiting for Cmd Ack";
                    break;
                }
                else
                {
                    if (((cmdAck.m_sCmd == "ack") & ((idCmdWaitingForAck == cmdAck.m_id) 
                                | (cmdAck.m_sText != ""))))
                    {
                        ackBuffer = cmdAck.m_buffer;
                        sAck = cmdAck.m_sText;
                        break;
                    }
                }
            }
            m_bWaitingForAck = false;
            return sAck;
        }
        
        public static bool AddressAndSendStrAndWaitForAck(string sAddress, string sCmd, string sText, byte[] buffer, double secsMaxWait = 5)
        {
            CCmdMsg cm = new CCmdMsg(modReceiver.g_sLocalAddress, sAddress, sCmd, sText, buffer, -1);
            g_iNextCmdId = (g_iNextCmdId + 1);
            local.g_MessageQueue.Send(cm);
            // wait for reply
            CCmdMsg serverMsg;
            serverMsg = modReceiver.WaitForNextIncommingCmdMsg(secsMaxWait, cm.m_id);
            if ((serverMsg.m_sCmd == "timeout"))
            {
                return false;
            }
            local.gAssert((serverMsg.m_sCmd == "ack"), "Unrecognized message received by master in place of 'ack'.");
            return true;
        }
        
        internal static void CheckDiskIntegrity()
        {
        }
        
        private static void SetupAsMaster()
        {
            modReceiver.g_sLocalAddress = "Master";
            local.g_MessageQueue.Purge();
        }
    }
}
namespace CmdMessaging.My.Resources
{
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [Microsoft.VisualBasic.HideModuleNameAttribute()]
    [Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed class Resources
    {
        
        
        private static System.Resources.ResourceManager resourceMan;
        
        private static System.Globalization.CultureInfo resourceCulture;
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    System.Resources.ResourceManager temp = new System.Resources.ResourceManager("CmdMessaging.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }
    }
}
namespace CmdMessaging.My
{
    
    
    [Microsoft.VisualBasic.HideModuleNameAttribute()]
    [Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    [System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal sealed class MySettingsProperty
    {
        
        [System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static MySettings Settings
        {
            get
            {
                return MySettings.Default;
            }
        }
    }
}
