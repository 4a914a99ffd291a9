/*
 * Declares only a private constructor, so no code outside the class can create an instance.
 */
namespace GoogleSheets {
  internal class NonInstantiable {
    private NonInstantiable() {
    }
  }
}
