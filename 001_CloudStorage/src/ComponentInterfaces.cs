using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>A public component that runs "name=value" config requests (Config).</summary>
	internal interface IConfigurable {
		Task<string> Config(string configurationString);
	}

	/// <summary>A public component whose running operation can be stopped (Interrupt).</summary>
	internal interface IInterruptible {
		Task Interrupt();
	}

	/// <summary>A public cloud storage component: configurable and interruptible.</summary>
	internal interface ICloudComponent : IConfigurable, IInterruptible {
	}
}
