/*
 * Declares FormatterFactory as a class with no fields or methods.
 */
namespace GoogleSheets {
  class FormatterFactory {
  }
}
