namespace ceo19.d.xC {
	/// <summary>A holder of a resource: yO releases what it holds.</summary>
	internal interface LN {
		void yO();
	}

	/// <summary>A resource that can be released (nF).</summary>
	internal interface IrY {
		void nF();
	}
}
