/*
 * Builds table aliases of the form T_<alias>, T<n>_<alias> or T_<name> and keeps them in the
 * RenameMap fields created in the constructor. GenerateAlias writes TableNames and AliasByTable,
 * ResolveAlias reads AliasByTable, and RegisterColumnAlias and ResolveColumnAlias share
 * ColumnAliases. Both resolve methods return their input unchanged when ExpressionUtil.qV returns
 * true for the stored value.
 */
using System;
using EvdeFen.Sql;

namespace Licensing {
  internal class AliasRegistry {
    /// <summary>
    /// Constructor
    /// </summary>
    public AliasRegistry() {
      this.TableNames = new RenameMap<string, string>();
      this.AliasByTable = new RenameMap<string, string>();
      this.ColumnAliases = new RenameMap<string, string>();
      this.ResolvedNames = new RenameMap<string, string>();
    }
    internal RenameMap<string, string> TableNames = null;
    /// <summary>
    /// Generates the alias of a table
    /// </summary>
    /// <param name="table"></param>
    /// <returns></returns>
    public string GenerateAlias(SqlTable table) {
      // An alias is built and stored only when qV returns true for the value TableNames.h gives
      // for this name; otherwise that value is returned as it is.
      string text = this.TableNames.h(table.GetName());
      if (ExpressionUtil.qV(text) == true) {
        try {
          if (table.HasAlias() == true) {
            // When the alias equals the name ignoring case, a counter is added until the
            // lowercased candidate is not a key of AliasByTable: for alias orders with t_orders
            // taken, the next try is T1_orders, then T2_orders.
            if (table.GetName().ToLower().Equals(table.GetAlias().ToLower()) == true) {
              text = "T_" + table.GetAlias();
              int num = 1;
              while (this.AliasByTable.ContainsKey(text.ToLower()) == true) {
                text = "T" + num + "_" + table.GetAlias();
                num++;
              }
            } else {
              // An alias that differs from the name is prefixed without checking AliasByTable, so
              // two tables with the same alias get the same text.
              text = "T_" + table.GetAlias();
            }
          } else {
            // Without an alias the candidate starts from the name, for example T_orders, and is
            // retried with a counter while AliasByTable has it as a key.
            text = "T_" + table.GetName();
            int num = 1;
            while (this.AliasByTable.ContainsKey(text.ToLower()) == true) {
              text = "T" + num + "_" + table.GetAlias();
              num++;
            }
          }
        } catch (Exception) {
          // Any exception from the table accessors falls back to T_ plus the name, with no clash
          // check.
          text = "T_" + table.GetName();
        }
        // Both maps are written each time a new alias is built, AliasByTable under the lowercased
        // alias so that ResolveAlias, which also lowercases, matches it in any case.
        this.TableNames.X(table.GetName(), text);
        this.AliasByTable.X(text.ToLower(), table.GetAlias());
      }
      return text;
    }

    internal RenameMap<string, string> AliasByTable = null;
    /// <summary>
    /// GetName
    /// </summary>
    /// <param name="alias"></param>
    /// <returns></returns>
    public string ResolveAlias(string alias) {
      // The key is lowercased to match how GenerateAlias stored it.
      string @string = this.AliasByTable.h(alias.ToLower());
      if (ExpressionUtil.qV(@string) == false) {
        return @string;
      } else {
        return alias;
      }
    }
    internal RenameMap<string, string> ColumnAliases = null;
    /// <summary>
    /// Registers a column alias
    /// </summary>
    public void RegisterColumnAlias(string alias, string columnName) {
      // Keys are lowercased here and in ResolveColumnAlias, so lookups ignore the case of the
      // alias; the column name is kept as given.
      this.ColumnAliases.X(alias.ToLower(), columnName);
    }
    public string ResolveColumnAlias(string alias) {
      string @string = this.ColumnAliases.h(alias.ToLower());
      if (ExpressionUtil.qV(@string) == false) {
        return @string;
      } else {
        return alias;
      }
    }
    internal RenameMap<string, string> ResolvedNames = null;
  }
}
