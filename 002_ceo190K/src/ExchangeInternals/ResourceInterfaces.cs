namespace ceo19.d.xC {
	/// <summary>A holder of a resource, which Release releases.</summary>
	internal interface IResourceHolder {
		void Release();
	}

	/// <summary>A resource that can be released.</summary>
	internal interface IReleasable {
		void Release();
	}
}
