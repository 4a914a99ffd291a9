/*
 * Declares a single parameterless Finish method with no return value.
 */
namespace RssDataProvider
{
	internal interface IFinisher {
		void Finish();
	}
}
