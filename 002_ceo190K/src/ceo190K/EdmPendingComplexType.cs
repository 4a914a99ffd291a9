/*
 * Holds an entity type, a property and a string together; all three fields are public, mutable and
 * have no behavior.
 */
namespace ceo190K {
	internal sealed class EdmPendingComplexType {

		public EdmEntityType g = null;
		
		public EdmProperty j = null;

		public string R = "";
	}
}
