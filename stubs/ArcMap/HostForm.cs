// Stand-in for the desktop GIS host program: its window, with one toolbar button per add-in command
// and one that shows the whole map again, the map panel and a status line.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geometry;

namespace ArcMapHost
{
    public class HostForm : Form
    {
        public readonly Host Host;
        public readonly Panel MapPanel = new DoubleBufferedPanel { Dock = DockStyle.Fill, BackColor = Color.White };
        readonly ToolStrip toolbar = new ToolStrip();
        readonly ToolStripStatusLabel message = new ToolStripStatusLabel { Spring = true, TextAlign = ContentAlignment.MiddleLeft };
        readonly ToolStripProgressBar progress = new ToolStripProgressBar { Visible = false };

        class DoubleBufferedPanel : Panel { public DoubleBufferedPanel() { DoubleBuffered = true; } }

        public HostForm(Host host)
        {
            Host = host;
            Text = "Map - " + Environment.CurrentDirectory;
            Size = new Size(900, 700);
            var status = new StatusStrip();
            status.Items.Add(message);
            status.Items.Add(progress);
            foreach (var command in host.Commands)
            {
                var c = command;
                var item = new ToolStripButton(c.Caption) { Tag = c };
                item.Click += (s, e) => host.Press(c.Id);
                toolbar.Items.Add(item);
            }
            var full = new ToolStripButton("Full extent");
            full.Click += (s, e) => { var x = host.FullExtent; host.Map.Extent = new EnvelopeClass { XMin = x.XMin, YMin = x.YMin, XMax = x.XMax, YMax = x.YMax }; };
            toolbar.Items.Add(full);
            Controls.Add(MapPanel);
            Controls.Add(toolbar);
            Controls.Add(status);

            var display = host.Map.Display;
            display.Surface = MapPanel;
            MapPanel.Resize += (s, e) => { display.Transformation.Pixels = MapPanel.ClientSize; MapPanel.Invalidate(); };
            MapPanel.Paint += (s, e) => host.Map.Draw(e.Graphics, display.Transformation);
            MapPanel.MouseDown += (s, e) => { if (!RubberPolygonClass.Tracking) host.MapClick(e.X, e.Y); };
            host.Application.Status.Changed += ShowStatus;
            host.Application.CurrentToolChanged += ShowCommands;
            System.Windows.Forms.Application.Idle += (s, e) => ShowCommands();
            display.Transformation.Pixels = MapPanel.ClientSize;
        }

        void ShowStatus()
        {
            var bar = Host.Application.Status;
            message.Text = bar[0];
            progress.Visible = bar.ProgressVisible;
            progress.Minimum = bar.MinRange;
            progress.Maximum = Math.Max(bar.MinRange + 1, bar.MaxRange);
            progress.Value = Math.Max(progress.Minimum, Math.Min(progress.Maximum, bar.Position));
        }

        /// <summary>Each button is enabled as its command says; the current tool shows pressed.</summary>
        void ShowCommands()
        {
            foreach (var item in toolbar.Items.OfType<ToolStripButton>().Where(i => i.Tag is Command))
            {
                var c = (Command)item.Tag;
                item.Enabled = c.Instance.Enabled;
                item.Checked = ReferenceEquals(Host.Application.CurrentTool, c.Instance);
            }
        }
    }
}
