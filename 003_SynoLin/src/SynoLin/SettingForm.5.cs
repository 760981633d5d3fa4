using System.Drawing;
using System.IO.Ports;
using System.Management;
using System.Net.Sockets;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using Alien;
using Apulsetech;
using Apul.RFID.API;
using CYTEREN.UHF;
using Impinj.OctaneSdk;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Ribbon;
using Microsoft.Office.Tools.Excel;
using NurApiDotNet;
using Font = System.Drawing.Font;
using Timer = System.Timers.Timer;

namespace SynoLin
{
    public partial class SettingForm : Form
    {
    }
}
