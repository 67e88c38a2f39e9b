using MAINInterface.TB.Projects.PluginManager;
using OUTPUT___FrequencyVisualizer.Controls;

namespace OUTPUT___FrequencyVisualizer
{
	/// <summary>
	/// The output plugin of this part: on Connect it creates the PluginControl and publishes its grid
	/// as Content for a GUI plugin to host; Run plays or stops the wave.
	/// </summary>
	public class InitializeFrequencyVisualizer : clsOutputTemplate
	{
		private PluginControl _control;
		private FrequencyTypes _frequencyType = FrequencyTypes.Sinus;
		private int _frequency;

		public InitializeFrequencyVisualizer()
		{
			_ClassDescription = "Shows an animated wave of a frequency";
		}

		/// <summary>
		/// The published grid of the control, set once Connect is on.
		/// </summary>
		public clsGuiInfo Content { get; private set; }

		public override bool Connect
		{
			get { return base.Connect; }
			set
			{
				if (value && _control == null)
				{
					_control = new PluginControl();
					Content = _control.GetGuiInfo();
					_control.NestedControl.FrequencyType = _frequencyType;
					if (_frequency > 0) _control.NestedControl.Frequency = _frequency;
				}
				base.Connect = value;
			}
		}

		public override bool Run
		{
			get { return base.Run; }
			set
			{
				if (_control != null)
				{
					if (value) { _control.NestedControl.Initialize(); _control.NestedControl.Play(); }
					else _control.NestedControl.Stop();
				}
				base.Run = value;
			}
		}

		public FrequencyTypes FrequencyType
		{
			get { return _frequencyType; }
			set
			{
				_frequencyType = value;
				if (_control != null) _control.NestedControl.FrequencyType = value;
				OnPropertyChanged(Guid, "FrequencyType");
			}
		}

		public int Frequency
		{
			get { return _frequency; }
			set
			{
				_frequency = value;
				if (_control != null) _control.NestedControl.Frequency = value;
				OnPropertyChanged(Guid, "Frequency");
			}
		}
	}
}
