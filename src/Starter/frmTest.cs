/*
 * Reads a fixed AppSetting.json and parses it into AppSetting with DataContractJsonSerializer when
 * the form loads.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Windows.Forms;
using Barcode.BLL;
using Starter.BLL;

namespace Starter
{
    public partial class frmTest : Form
    {
        public frmTest()
        {
            InitializeComponent();
        }

        private void frmTest_Load(object sender, EventArgs e)
        {
            var data = File.ReadAllText("C:\\AppSetting.json");
            // The text becomes UTF-16 bytes, an encoding that this serializer's JSON reader
            // accepts.
            byte[] buffer = Encoding.Unicode.GetBytes(data);
            MemoryStream memoryStream = new MemoryStream(buffer);
            DataContractJsonSerializer dataContractJsonSerializer = new DataContractJsonSerializer(typeof(AppSetting));
            var app = (AppSetting)dataContractJsonSerializer.ReadObject(memoryStream);
        }
    }
}
