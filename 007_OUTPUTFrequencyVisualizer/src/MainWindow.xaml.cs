/*
 * The main window creates the visualizer plugin, and a button click connects and runs it inside
 * grid1.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace OUTPUT___FrequencyVisualizer
{
    public partial class MainWindow : Window
    {
        InitializeFrequencyVisualizer cPlugin;

        public MainWindow()
        {
            InitializeComponent();

            cPlugin = new InitializeFrequencyVisualizer();
        }

        /// <summary>
        /// Sets Connect before reading Content, moves the source Grid out of its parent into grid1,
        /// then sets the target, runs the plugin and sets the wave type and frequency. Disabling
        /// the button keeps this move from running twice.
        /// </summary>
        private void button1_Click(object sender, RoutedEventArgs e)
        {
            cPlugin.Connect = true;
            Grid oSourceControl = (Grid)cPlugin.Content.Parent;

            oSourceControl.Children.Remove((Grid)cPlugin.Content.FrameWorkElementSource);
            grid1.Children.Add((Grid)cPlugin.Content.FrameWorkElementSource);

            cPlugin.Content.FrameWorkElementTarget = grid1;

            cPlugin.Run = true;
            cPlugin.FrequencyType = Controls.FrequencyTypes.NegativeWave;
            cPlugin.Frequency = 100;

            button1.IsEnabled = false;
        }
    }
}
