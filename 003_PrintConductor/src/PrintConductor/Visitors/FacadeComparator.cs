/*
 * A WPF validation rule: a non-empty string fails when m_MappingContainer.RunIssuer rejects it,
 * while null, empty strings and non-string values always pass.
 */
using System.Globalization;
using System.Windows.Controls;
using PrintConductor.Consumers;
using Utils;

namespace PrintConductor.Visitors
{
  public class FacadeComparator : ValidationRule
  {
    public override ValidationResult Validate(object value, CultureInfo vis)
    {
      string str = value as string;
            if (str != null && !str.IsNullOrEmpty() && !FacadeModelVisitor.m_MappingContainer.RunIssuer(str))
                return new ValidationResult(false, null);
            return new ValidationResult(true, null);
    }
  }
}
