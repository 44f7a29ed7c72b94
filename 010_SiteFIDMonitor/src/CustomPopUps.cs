using System;
using System.Collections.Generic;
using Norlanor.Forms;
using System.Windows.Forms;
using System.Drawing;
using Norlanor.Workflow;
using Norlanor;
using Norlanor.Util;
#if PocketPC 
using Microsoft.WindowsMobile.Status;
using Microsoft.WindowsMobile.Configuration;
#else
using Microsoft.Win32;

#endif
using InTheHand.Net;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;
using ENG.GPS.WM;
using System.Xml.Serialization;
using Obraria.Licensing;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Pop-up base with custom drawing code.
    /// </summary>
    public class PopUp_Base : NorlanorPopUp, IExtendedAttributeSupporter
    {
        protected internal static int s_scaleFactor = 2;

        public PopUp_Base(string BlueprintFilePath) : base(BlueprintFilePath)
        {            
        }

        Bitmap m_bmpBuffer;
        Rectangle m_rectBorderHiLite;
        Rectangle m_rectBorderOuter;
        Rectangle m_rectBorderInner;
        Rectangle m_rectInterior;

        System.Windows.Forms.Panel m_Panel;
        
        bool m_PlayPopUpSound;
        SolidBrush m_brBorder = new SolidBrush(Color.Goldenrod);
        SolidBrush m_brBorderHiLite = new SolidBrush(Color.White);
        SolidBrush m_brInterior = new SolidBrush(Color.CornflowerBlue);

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            if (disposing)
            {
                if (m_bmpBuffer != null)
                {
                    m_bmpBuffer.Dispose();
                    m_bmpBuffer = null;
                }
                if (m_brBorder != null)
                {
                    m_brBorder.Dispose();
                    m_brBorder = null;
                }
                if (m_brBorderHiLite != null)
                {
                    m_brBorderHiLite.Dispose();
                    m_brBorderHiLite = null;
                }
                if (m_brInterior != null)
                {
                    m_brInterior.Dispose();
                    m_brInterior = null;
                }
            }
        }

        protected override void InitializeControls()
        {
            base.InitializeControls();

            if (m_Panel == null)
            {
                m_Panel = new System.Windows.Forms.Panel();
                m_Panel.Parent = this;
            }
            // Go through all the child controls and change the parent to the panel
            foreach (Control ctl in m_BlueprintControls)
            {
                if (Object.ReferenceEquals(ctl.Parent, this))
                {
                    ctl.Parent = null;
                    ctl.Parent = m_Panel;
                }
            }
        }

        protected override void InitializeData()
        {
            base.InitializeData();

            m_brBorder.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BorderColor");
            m_brInterior.Color = ThemeManager.CurrentTheme.GetColor("Bubble.BackColor");
            m_brBorderHiLite.Color = Color.WhiteSmoke;

            if (m_bmpBuffer!=null) 
            {
                m_bmpBuffer.Dispose();
                m_bmpBuffer = null;
            }
            m_bmpBuffer = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
            Graphics g = Graphics.FromImage(m_bmpBuffer);

            Bitmap screenCapture = null;
            screenCapture = NorlanorDraw.CaptureScreen(Screen.PrimaryScreen.Bounds);
            g.DrawImage(screenCapture, 0, 0);
            screenCapture.Dispose();
            screenCapture = null;

            {
                Bitmap bmp;
                bmp = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
                Graphics g2 = Graphics.FromImage(bmp);
                g2.Clear(Color.Black);
                g2.Dispose();
                g2 = null;
                NorlanorDraw.DrawImageAlpha(g, bmp, 180, 0, 0);
                bmp.Dispose();
                bmp = null;
            }

            int iMargin = 8*s_scaleFactor;
            int iBorder = 3*s_scaleFactor;
            int w = 0;
            int h = 0;
            int x = 0;
            int y = 0;
            w = m_configWidth*s_scaleFactor;
            h = m_configHeight*s_scaleFactor;
            x = (Screen.PrimaryScreen.Bounds.Width-w)/2;
            y = (Screen.PrimaryScreen.Bounds.Height-h)/2;
            m_rectInterior = new Rectangle(x,y,w,h);
            m_rectBorderInner = new Rectangle(x-iBorder,y-iBorder,w+iBorder*2,h+iBorder*2);
            m_rectBorderOuter = new Rectangle(x - iBorder - iMargin, y - iBorder - iMargin, w + iBorder * 2 + iMargin * 2, h + iBorder * 2 + iMargin * 2);
            m_rectBorderHiLite = new Rectangle(x - iBorder - iMargin - s_scaleFactor, y - iBorder - iMargin - s_scaleFactor, w + iBorder * 2 + iMargin * 2 + s_scaleFactor, h + iBorder * 2 + iMargin * 2 + s_scaleFactor);

            NorlanorDraw.FillRoundedRectangle(g, m_brBorderHiLite, m_rectBorderHiLite, 11*s_scaleFactor);
            NorlanorDraw.FillRoundedRectangle(g, m_brBorder, m_rectBorderOuter, 11*s_scaleFactor);
            NorlanorDraw.FillRoundedRectangle(g, m_brInterior, m_rectBorderInner, 5*s_scaleFactor);
            g.Dispose();
            g = null;

            m_Panel.Bounds = m_rectInterior;
            m_Panel.BackColor = m_brInterior.Color;

            m_PlayPopUpSound = true;
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            e.Graphics.DrawImage(m_bmpBuffer, 0, 0);
            
            if (m_PlayPopUpSound)
            {
                NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(@"\Windows\infbeg.wav");
                m_PlayPopUpSound = false;
            }
        }
    }

    public class PopUp_PickList_Generic : PopUp_Base
    {
        UIList m_body;
        UIPanel m_actionBar;

        string m_listName;
        string m_targetPropertyName;
        public string ListName 
        {
            get { return m_listName; }
            set { m_listName = value; }
        }
        public string TargetPropertyName 
        {
            get { return m_targetPropertyName; }
            set { m_targetPropertyName = value; }
        }

        protected override void InitializeData()
        {
            base.InitializeData();

            m_body = (UIList)GetExtendedAttribute("grid_Body");
            m_actionBar = (UIPanel)GetExtendedAttribute("dp_Action");

            m_actionBar.FieldClicked -= new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
            m_actionBar.FieldClicked += new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
            m_body.FieldClicked -= new UIList.FieldClickedEventHandler(m_body_FieldClicked);
            m_body.FieldClicked += new UIList.FieldClickedEventHandler(m_body_FieldClicked);
            
            List<ValidValue> validValues = null;
            try
            {
                validValues = ValidValueManager.GetValidValues(m_listName);
                m_body.DataSource = validValues;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }

            if (validValues == null)
            {
                return;
            }

            object currValue = null;
            currValue = PropertyUtil.GetPropertyValue(this, m_targetPropertyName);
            for (int i = 0; i <= validValues.Count - 1; i++)
            {
                if (validValues[i].ValueCode.Equals(currValue))
                {
                    m_body.SelectedDataSourceIndex = i;
                    return;
                }
            }
        }

        protected override void ClearData()
        {
            base.ClearData();
            m_listName = String.Empty;
            m_targetPropertyName = String.Empty;
            m_body.DataSource = null;
        }

        public PopUp_PickList_Generic(string blueprintPath)
            : base(blueprintPath)
        {
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_actionBar != null)
                {
                    m_actionBar.FieldClicked -= new UIPanel.FieldClickedEventHandler(m_actionBar_FieldClicked);
                }
                if (m_body != null)
                {
                    m_body.FieldClicked -= new UIList.FieldClickedEventHandler(m_body_FieldClicked);
                }
            }
            base.Dispose(disposing);
        }

        private void m_actionBar_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name.ToLower())
            {
                case "btn_cancel":
                    OnCancel();
                    break;
                case "btn_save":
                    OnSave();
                    break;
            }
        }
        private void m_body_FieldClicked(object sender, FieldClickedEventArgs e)
        {
            switch (e.Field.Name.ToLower())
            {
                case "de_value":
                    OnSave();
                    break;
            }
        }

        private void OnSave()
        {
            //Get the selected item from the grid.
            ValidValue valueFromGrid = null;
            valueFromGrid = (ValidValue)m_body.SelectedDataObject;
            if (valueFromGrid == null)
            {
                this.SetState("Done");
                return;
            }

            PropertyUtil.SetPropertyValue(this, m_targetPropertyName, valueFromGrid.ValueCode);
            this.SetState("Done");
            return;
        }

        private void OnCancel()
        {
            SetState("Cancel");
        }
    }
}
