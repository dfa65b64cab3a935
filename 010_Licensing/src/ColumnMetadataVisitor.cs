/*
 * Works out result-column metadata for a parsed SQL statement, using per-table schemas held in a
 * map keyed by lowercase table name. A caller first visits the statement, which stores it in
 * fStatement, and then visits each column. For each column the visitor finds the table schema,
 * builds metadata according to the column's kind, and then settles the column's original name and
 * its formula and constant flags. A subquery column is visited with this same visitor, so
 * fStatement holds the subquery while that happens. Two static helpers are also provided: one
 * builds a select-only parser from a schema, and one prepares the arguments of a formula function.
 */
using System;

using EvdeFen.Sql;


namespace Licensing {


    internal class ColumnMetadataVisitor : ISqlQueryVisitor{
        private HiveConnection fHandler;
        private FormulaCollection fFormulas;
        private string fServerTable;
        private string fClientTable;
        private string fAlias;
        private ColumnMap<string, ColumnCollection> fSchemaMap;
        private SqlStatement fStatement;
        /// <summary>
        /// Lowercase column alias mapped to an original name; when ResolveOriginalName finds a
        /// column's alias here, that name overrides the column name.
        /// </summary>
        private ColumnMap<string, string> fColumnAliasMap = new ColumnMap<string, string>();


        /// <summary>
        /// schemaMap keys are compared with lowercased table names, so entries must be stored in
        /// lowercase or they will not be found.
        /// </summary>
        public ColumnMetadataVisitor(HiveConnection handler, FormulaCollection formulas, string serverTable, string clientTable, string alias, ColumnMap<string, ColumnCollection> schemaMap){
            this.fHandler = handler;
            this.fFormulas = formulas;
            this.fServerTable = serverTable;
            this.fClientTable = clientTable;
            this.fAlias = alias;
            this.fSchemaMap = schemaMap;
        }


        /// <summary>
        /// Passes no statement, so every column of the resulting parser is unqualified.
        /// </summary>
        public static SqlParser CreateSchemaParser(ColumnCollection pSchemaCollection, string pTableName, bool pIsWriting){
            SqlParser pSqlParser = BuildSchemaParser(pSchemaCollection, pTableName, pIsWriting, null);
            return pSqlParser;
        }



        /// <summary>
        /// Builds a synthetic SELECT that lists each schema column in schema order, reading from
        /// pTableName. If a statement is supplied, a column whose table name resolves in that
        /// statement is qualified with that table's alias. An empty schema raises an error.
        /// </summary>
        public static SqlParser BuildSchemaParser(ColumnCollection pSchemaCollection, string pTableName, bool pIsWriting, SqlStatement pStatement) {
            if (!pSchemaCollection.IsEmpty()){
                SqlCollection<SqlColumn> pColumns = new SqlCollection<SqlColumn>();
                for (int pIndex = 0; pIndex < pSchemaCollection.GetCount(); pIndex++){
                    // The condition reduces to pIsWriting && !IsUpdatable, so only non-updatable
                    // columns are skipped, and only when writing. For example, with writing on and
                    // updatable flags of {true, false, true}, columns 0 and 2 are kept.
                    if (pIsWriting && (!pIsWriting || !pSchemaCollection.IsUpdatable(pIndex))){
                        continue;
                    }
                    SqlTable pTable = null;
                    // A column whose table name is empty, or whose table does not resolve, is left
                    // with a null table and stays unqualified.
                    if (pStatement != null && !StringUtil2.IsNullOrEmpty(pSchemaCollection.GetTableName(pIndex))){
                        SqlTable pCurTable = pStatement.GetResolvedTable(pSchemaCollection.GetTableName(pIndex));
                        if (pCurTable != null){
                            pTable = new SqlTable(pCurTable.GetAlias());
                        }
                    }
                    string pColName = pSchemaCollection.GetColumnName(pIndex);
                    SqlGeneralColumn pColumn = new SqlGeneralColumn(pTable, pColName);
                    pColumns.Add(pColumn);
                }
                SqlParser pSqlParser = new SqlParser(new SqlSelectStatement(pColumns, null, null, null, null, false, new SqlTable(pTableName), null, false, null, null, false, null));

                return pSqlParser;
            }
            // Reached only when the schema is empty.
            throw ErrorFactory.Create("MetadataSchemaMgr", "Unable to get schema.");
        }


        /// <summary>
        /// Builds one argument per formula parameter, in parameter order, and hands the array to
        /// pFunction.Prepare. A column parameter becomes a metadata binding, and a constant or
        /// value parameter becomes a static value. A parameter of any other kind leaves its slot
        /// null. A nested formula is prepared recursively, and its dynamic binding is used as the
        /// argument.
        /// </summary>
        public static IFunctionArg PrepareFunctionArg(IFunction pFunction, SqlFormulaColumn pColumn, FormulaCollection pFormulas, ColumnCollection pSchemaCollection){


            SqlCollection<SqlExpression> pParams = pColumn.GetParameters();
            IFunctionArg[] pFl = new FunctionArgument[pParams.Size()];


            for (int pIndex = 0; pIndex < pParams.Size(); pIndex++){
                SqlExpression pParam = pParams.Get(pIndex);

                if (pParam is SqlGeneralColumn){
                    SqlGeneralColumn c = (SqlGeneralColumn) pParam;

                    MetaInfo pMi = null;

                    // A column that is not found in the schema, or a null schema, still produces
                    // an argument, but with null metadata.
                    if (pSchemaCollection != null && pSchemaCollection.Contains(c.GetColumnName())){
                        ColumnInfo pCi = pSchemaCollection.GetColumn(c.GetColumnName());
                        pMi = MetaInfo.CreateFrom(-1, pCi.GetTableName(), pCi.GetTableName(), pCi.GetColumnName(), pCi.GetColumnName(), pCi);
                    }

                    pFl[pIndex] = new FunctionArgument(pMi, null);
                }else if (pParam is SqlFormulaColumn){
                    SqlFormulaColumn c = (SqlFormulaColumn) pParam;
                    // Nested formulas are looked up by the nested column's alias. Without a
                    // formula collection, or when no formula matches, the argument's metadata
                    // stays null.
                    IFormula pFormula = (pFormulas == null) ? null : pFormulas.GetFormula(c.GetAlias());
                    ColumnInfo pMi = null;

                    if (pFormula != null){
                        IFunctionArg pFunctionArg = PrepareFunctionArg(pFormula.GetFunction(), c, pFormulas, pSchemaCollection);
                        pMi = pFunctionArg.GetDynamicBinding();
                    }

                    pFl[pIndex] = new FunctionArgument(pMi, null);
                }else if(pParam is SqlOperationExpression){
                    SqlOperationExpression c = (SqlOperationExpression) pParam;
                    int type;
                    if(c.GetOperator() == SqlOperationType.CONCAT){
                        type = 16;
                    } else{
                        type = 8;
                    }
                    pFl[pIndex] = new FunctionArgument(new MetaInfo(-1, "", "", "", "", pFunction.GetName(), pFunction.GetName(), type, 0, 0, 0, 0, false, false, false, true, true, false, false, null, null, null), null );
                }else if (pParam is SqlConstantColumn){
                    // A constant column is evaluated through its inner expression, while a value
                    // expression further down is evaluated directly; both give a static argument
                    // with no metadata.
                    SqlConstantColumn c = (SqlConstantColumn) pParam;
                    SqlExpression pExpr = c.GetExpr();

                    SqlValue pSqlValue = pExpr.Evaluate();



                    pFl[pIndex] = new FunctionArgument(null, pSqlValue);
                } else if (pParam is SqlValueExpression){
                    SqlValueExpression c = (SqlValueExpression) pParam;
                    SqlValue pSqlValue = c.Evaluate();




                    pFl[pIndex] = new FunctionArgument(null, pSqlValue);
                }
            }

            IFunctionArg pArg = null;
            try{
                pArg = pFunction.Prepare(pFl);
            } catch (Exception pE){

                // Any failure in Prepare is rethrown as a LogException carrying the formatted
                // message and the original exception.
                throw new LogException("", ErrorFormatter.GetMessage(pE), pE);

            }

            return pArg;
        }

        public void Visit(SqlTable pTable){
            
        }



        /// <summary>
        /// Must run before the statement's columns are visited, because Visit(SqlColumn) and the
        /// metadata setters read fStatement.
        /// </summary>
        public void Visit(SqlStatement pSqlStatement){
            fStatement = pSqlStatement;
        }

        /// <summary>
        /// Fills in pColumn's metadata and then resolves its original name. It raises an error when
        /// a plain column's table has no schema, or when no metadata could be set.
        /// </summary>
        public void Visit(SqlColumn pColumn){

            // An unqualified column falls back to the visitor's fAlias, so it is looked up under
            // the visitor's own table.
            string tableName = pColumn.GetTable() != null ? pColumn.GetTable().GetAlias() : null;
            if (StringUtil2.IsNullOrEmpty(tableName)){
                tableName = fAlias;
            }

            // The ordinal is the column's position in the statement's select list, not its
            // position in the schema.
            int pOrdinalPosition = fStatement.GetColumns().IndexOf(pColumn);
            ColumnCollection pSchemaCollection = null;

            if (!StringUtil2.IsNullOrEmpty(tableName)) {
                SqlTable pResolvedTable = fStatement.GetResolvedTable(tableName);
                if (pResolvedTable != null){
                    tableName = pResolvedTable.GetValidName();
                }

                // Table names are lowercased before the lookup. For example, alias "o" resolving
                // to "Orders" is looked up as "orders".
                string pTableName = tableName.ToLower();

                if (fSchemaMap != null && fSchemaMap.ContainsKey(pTableName)){
                    pSchemaCollection = fSchemaMap.Get(pTableName);
                }
            }

            if (pColumn is SqlGeneralColumn){
                if (pSchemaCollection == null){
                    throw ErrorFactory.Create("MetadataSchemaMgr", "Unable to retrieve columns for table [{0}].", tableName);
                }

                // Only a SELECT with no joins takes the single-table path. Joined selects and
                // other statement kinds search the whole schema map instead, by the column's own
                // table.
                if (fStatement is SqlSelectStatement && (((SqlSelectStatement) fStatement).GetJoins() == null || ((SqlSelectStatement) fStatement).GetJoins().Size() < 1)){
                    SetGeneralColumnMeta(pOrdinalPosition, (SqlGeneralColumn) pColumn, pSchemaCollection);
                }else{
                    SetJoinColumnMeta(pOrdinalPosition, (SqlGeneralColumn) pColumn, fSchemaMap);
                }
            }else if (pColumn is SqlFormulaColumn){
                // Formula and constant columns get metadata only when fFormulas has an entry for
                // their alias; otherwise the check below throws.
                SetFormulaColumnMeta(pOrdinalPosition, (SqlFormulaColumn) pColumn, pSchemaCollection);
            }else if (pColumn is SqlConstantColumn){
                SetConstantColumnMeta(pOrdinalPosition, (SqlConstantColumn) pColumn);
            }else if (pColumn is SqlOperationColumn){
                SetOperationColumnMeta(pOrdinalPosition, (SqlOperationColumn) pColumn);
            }else if (pColumn is SqlSubQueryColumn){
                // The subquery is visited only for its own columns. The outer column still gets
                // fixed metadata with type code -99 and size 2000.
                SqlSubQueryExpression pExpr = (SqlSubQueryExpression) ((SqlSubQueryColumn) pColumn).GetExpr();
                if (pExpr != null){
                    SqlStatement pOuterStatement = fStatement;
                    try{
                        // The subquery is visited with this same visitor, so fStatement is put
                        // back to the outer statement afterwards for any later columns and for
                        // ResolveOriginalName below.
                        pExpr.GetQuery().Accept(this);
                    } catch (Exception pE){
                        throw new LogException("", ErrorFormatter.GetMessage(pE), pE);
                    } finally{
                        fStatement = pOuterStatement;
                    }
                }

                pColumn.SetMetadata(new SqlColumnMeta(new MetaInfo(pOrdinalPosition, "", "", "", "", pColumn.GetColumnName(), pColumn.GetAlias(), -99, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null)));
            }


            // Catches every path above that set nothing. Examples are a formula or constant alias
            // with no entry, or a joined column whose table key is missing from the schema map.
            if (pColumn.GetMetadata() == null){
                throw ErrorFactory.Create("MetadataSchemaMgr", "Unrecognized column [{0}] in query for table [{1}].", pColumn.GetColumnName(), tableName);
            }

            ResolveOriginalName(pColumn, pSchemaCollection);
        }

        public void Visit(SqlConditionNode pCondition){
            
        }

        /// <summary>
        /// Sets OriginalName in several steps, each of which may override the one before: the
        /// metadata column name, then the alias map, then the internal column name, then the
        /// formula alias, and finally the alias when the source resolves aliases. It also sets the
        /// Formula, SqlConstant and Evaluate flags from fFormulas.
        /// </summary>
        private void ResolveOriginalName(SqlColumn pColumn, ColumnCollection pSchemaCollection) {
            SqlColumnMeta pSqlColumnMeta = pColumn.GetMetadata();
            pSqlColumnMeta.OriginalName = pSqlColumnMeta.GetInfo().GetColumnName();
            string pAlias = pColumn.GetAlias();


            if (StringUtil2.IsNullOrEmpty(pSqlColumnMeta.OriginalName)){
                pSqlColumnMeta.OriginalName = "";
            }

            if (StringUtil2.IsNullOrEmpty(pAlias)){
                pAlias = "";
            }

            // Lookups use the lowercased alias. A column aliased "AMT" therefore matches formula,
            // constant and alias-map entries stored under "amt".
            pAlias = pAlias.ToLower();

            if (fColumnAliasMap.GetCount() > 0 && fColumnAliasMap.ContainsKey(pAlias)){
                pSqlColumnMeta.OriginalName = fColumnAliasMap.Get(pAlias);
            }

            string tableName = pSqlColumnMeta.GetInfo().GetTableName();

            if (StringUtil2.IsNullOrEmpty(tableName)){
                tableName = fStatement.GetTableName();
            }

            // The internal name replaces the original name only when the option is on, a handler
            // exists, and the table does not start with "sys_". The schema must also hold the
            // column with a non-empty "internalcolumnname" extra entry.
            if (fHandler != null && !StringUtil2.IsNullOrEmpty(tableName) && SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.UseInternalName)){
                if (!tableName.ToLower().StartsWith("sys_")){
                    if (pSchemaCollection != null && pSchemaCollection.Contains(pSqlColumnMeta.OriginalName)){
                        string pInternalName = pSchemaCollection.GetExtraInfo(pSqlColumnMeta.OriginalName, "internalcolumnname");

                        if (!StringUtil2.IsNullOrEmpty(pInternalName)){
                            pSqlColumnMeta.OriginalName = pInternalName;
                        }
                    }
                }
            }

            // A formula is evaluated here only when its function is not server-side; a formula
            // whose function is null keeps EvaluateFormula true. Server-side formulas and columns
            // with no formula get false.
            if (fFormulas != null){
                pSqlColumnMeta.Formula = fFormulas.GetFormula(pAlias);

                if (pSqlColumnMeta.Formula != null){
                    pSqlColumnMeta.EvaluateFormula = true;

                    IFunction pFunction = pSqlColumnMeta.Formula.GetFunction();

                    if (pFunction != null){
                        if (pFunction.IsServerSideFunction()){
                            pSqlColumnMeta.EvaluateFormula = false;
                        }
                    }
                }else{
                    pSqlColumnMeta.EvaluateFormula = false;
                }
 
                pSqlColumnMeta.SqlConstant = fFormulas.GetConstant(pAlias);

                if (pSqlColumnMeta.SqlConstant != null){
                    pSqlColumnMeta.EvaluateConstant = true;
                }else{
                    pSqlColumnMeta.EvaluateConstant = false;
                }

                // A formula column is known by its lowercased alias. For example, "price*qty AS
                // Total" ends with OriginalName "total".
                if (pSqlColumnMeta.Formula != null){
                    pSqlColumnMeta.OriginalName = pAlias;
                }
            }
            

            // When the source resolves aliases itself, any aliased column outside system tables
            // takes its lowercased alias, overriding every earlier step.
            if (SqlDialectRegistry.ConfigurationStore.GetConfigAsBoolean(DbOptions.SourceResolvesAliases, false) && fStatement != null && !ColumnInfoFactory.IsSystemTable(fStatement.GetTableName())){
                if (pColumn.HasAlias()){
                    pSqlColumnMeta.OriginalName = pAlias;
                }
            }
        }

        /// <summary>
        /// Single-table path. A column found in the schema copies its schema info, with the
        /// select-list ordinal and the table alias. Otherwise it gets generic metadata.
        /// </summary>
        private void SetGeneralColumnMeta(int pOrdinalPosition, SqlColumn pColumn, ColumnCollection pSchemaCollection) {
            string pOriginalColumnName = pColumn.GetColumnName();
            string pAlias = null;
            SqlTable pSqlTable = pColumn.GetTable();


            if (pSqlTable != null){
                pAlias = pSqlTable.GetAlias();
            }

            if (pSchemaCollection != null && pSchemaCollection.Contains(pOriginalColumnName)){
                ColumnInfo pColInf = pSchemaCollection.GetColumn(pOriginalColumnName);
                pColumn.SetMetadata(new SqlColumnMeta(MetaInfo.CreateFrom(pOrdinalPosition, pColInf.GetTableName(), pAlias, pColInf.GetColumnName(), pColumn.GetAlias(), pColInf)));
            }else{
                // Fallback for a column that is not in the schema: ordinal -1, type code 16, size
                // 2000, with the query's own column name and alias.
                pColumn.SetMetadata(new SqlColumnMeta(new MetaInfo(-1, "", "", "", "", pOriginalColumnName, pColumn.GetAlias(), 16, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null)));
            }
        }

        /// <summary>
        /// Join path. The column's table, or fAlias when the column is unqualified, is resolved to
        /// its real name and lowercased to pick the schema from the map. If the map lacks that key,
        /// no metadata is set and Visit raises its error.
        /// </summary>
        private void SetJoinColumnMeta(int pOrdinalPosition, SqlColumn pColumn, ColumnMap<string, ColumnCollection> pSchemaMap ) {
            string pAlias = pColumn.GetTable() != null ? pColumn.GetTable().GetAlias() : null;
            if (StringUtil2.IsNullOrEmpty(pAlias)){
                pAlias = fAlias;
            }
            SqlTable pResolvedTable = fStatement.GetResolvedTable(pAlias);




            if (pResolvedTable != null){
                pAlias = pResolvedTable.GetValidName();
            }

            // An unqualified column falls back to the visitor's fAlias, as in Visit.
            string pTableName = pAlias.ToLower();
            string pTableAlias = null;
            SqlTable pSqlTable = pColumn.GetTable();

            if (pSqlTable != null){
                pTableAlias = pSqlTable.GetAlias();
            }

            if (pSchemaMap.ContainsKey(pTableName)){
                ColumnCollection pSchemaCollection = pSchemaMap.Get(pTableName);
                string pOriginalColumnName = pColumn.GetColumnName();



                if (pSchemaCollection != null && pSchemaCollection.Contains(pOriginalColumnName)){
                    ColumnInfo pColumnInfo = pSchemaCollection.GetColumn(pOriginalColumnName);

                    MetaInfo pMetaInfo = null;

                    // In a join query, the ordinal, catalog and schema come from the schema's own
                    // column info rather than from the select-list position. The extra info is
                    // cloned into the new MetaInfo.
                    if (fStatement != null && fStatement.IsJoinQuery()){
                        pMetaInfo = new MetaInfo(
                            pColumnInfo.GetOrdinal(),
                            pColumnInfo.GetCatalogName(),
                            pColumnInfo.GetSchemaName(),
                            pColumnInfo.GetTableName(),
                            pTableAlias,
                            pColumnInfo.GetColumnName(),
                            pColumn.GetAlias(),
                            pColumnInfo.GetDataType(),
                            0,
                            pColumnInfo.GetColumnSize(),
                            pColumnInfo.GetPrecision(),
                            pColumnInfo.GetScale(),
                            pColumnInfo.GetIsDbGenerated(),
                            pColumnInfo.GetIsOwnedByDB(),
                            pColumnInfo.GetIsHidden(),
                            true,
                            pColumnInfo.GetIsReadonly(),
                            pColumnInfo.GetIsKey(),
                            pColumnInfo.GetIsAutoIncrement(),
                            pColumnInfo.GetDescription(),
                            pColumnInfo.GetReference(),
                            InfoUtilities.CloneExtraInfo(pColumnInfo)
                        );
                    }else{
                        pMetaInfo = MetaInfo.CreateFrom(pOrdinalPosition, pColumnInfo.GetTableName(), pTableAlias, pColumnInfo.GetColumnName(), pColumn.GetAlias(), pColumnInfo);
                    }
                    pColumn.SetMetadata(new SqlColumnMeta(pMetaInfo));
                }else{
                    // Same generic fallback as in SetGeneralColumnMeta, for a table that is known
                    // but a column that is not.
                    pColumn.SetMetadata(new SqlColumnMeta(new MetaInfo(-1, "", "", "", "", pOriginalColumnName, pColumn.GetAlias(), 16, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, null)));
                }
            }
        }

        /// <summary>
        /// Does nothing when there is no formula for the column's alias, which leaves Visit to
        /// raise its error.
        /// </summary>
        private void SetFormulaColumnMeta(int pOrdinalPosition, SqlColumn pColumn, ColumnCollection pSchemaCollection) {
            IFormula pFormula = (fFormulas == null) ? null : fFormulas.GetFormula(pColumn.GetAlias());

            if (pFormula != null){
                IFunction pFunction = pFormula.GetFunction();

                // Metadata the schema already holds under the alias is reused only for server-side
                // or native functions, and only when that entry is a MetaInfo.
                bool evalAllowed = pFunction.IsServerSideFunction() || pFunction is NativeFunction;

                if (evalAllowed && pSchemaCollection != null && pSchemaCollection.Contains(null, pColumn.GetAlias())){
                    ColumnInfo pMi = pSchemaCollection.GetColumn(null, pColumn.GetAlias());

                    if (pMi is MetaInfo){
                        pColumn.SetMetadata(new SqlColumnMeta(pMi));
                        return;
                    }
                }

                ItemList<string> pStringList = new ItemList<string>();
                int pDataType = -99;
                bool pIsPrimaryKey = false;
                // Otherwise the type comes from the prepared arguments: first the dynamic binding,
                // which also supplies the key flag, then the static value's type. If neither is
                // set, it stays -99.
                IFunctionArg pFunctionArg = PrepareFunctionArg(pFunction, (SqlFormulaColumn) pColumn, fFormulas, pSchemaCollection);
                ColumnInfo pColInf = pFunctionArg.GetDynamicBinding();

                if (pColInf != null){
                    pIsPrimaryKey = pColInf.GetIsKey();
                    pDataType = pColInf.GetDataType();
                }else if (pFunctionArg.GetStaticBinding() != null){
                    SqlValue pTValue = pFunctionArg.GetStaticBinding();
                    pDataType = pTValue.GetDataType();
                }

                // The returned array holds length, precision and scale at indexes 0, 1 and 2.
                int[] pLengthAndPrecAndScale = ColumnInfoFactory.GetSizeInfo(fHandler, pDataType, null, null, false);


                MetaInfo pMetaInfo = new MetaInfo(pOrdinalPosition, "", "", null, null, pColumn.GetColumnName(), pColumn.GetAlias(), pDataType, 0, pLengthAndPrecAndScale[0], pLengthAndPrecAndScale[1], pLengthAndPrecAndScale[2], false, false, false, true, true, pIsPrimaryKey, false, null, null, pStringList);

                pColumn.SetMetadata(new SqlColumnMeta(pMetaInfo));
            }
        }

        /// <summary>
        /// Like formulas, a constant column gets metadata only when fFormulas holds a constant
        /// under its alias. The type code is 16 by default.
        /// </summary>
        private void SetConstantColumnMeta(int pOrdinalPosition, SqlColumn pColumn) {
            SqlValue pConstant = (fFormulas == null) ? null : fFormulas.GetConstant(pColumn.GetAlias());

            if (pConstant != null)
            {
                int pDataType = 16;

                // A NUMBER constant gets type code 11 if its text parses as a double, or 8 if
                // parsing throws. A BOOLEAN constant gets 3.
                if (pConstant.GetValueType() == SqlValueType.NUMBER){
                    try {
                        double pDoubleVal = MetadataReader.ParseDouble(pConstant.GetValueAsString(null));
                        pDataType = 11;
                    } catch (Exception) {
                        pDataType = 8;
                    }
                }else if (pConstant.GetValueType() == SqlValueType.BOOLEAN){
                    pDataType = 3;
                }

                int[] pLengthAndPrecAndScale = DataTypeSizes.GetLengthPrecisionScale(pDataType, null, null);

                MetaInfo pMetaInfo = new MetaInfo(pOrdinalPosition, "", "", "", "", pColumn.GetAlias(), pColumn.GetAlias(), pDataType, 0, pLengthAndPrecAndScale[0], pLengthAndPrecAndScale[1], pLengthAndPrecAndScale[2], false, false, false, false, true, false, false, "This column ia automatically generated and maps to a constant.", null, null);

                pColumn.SetMetadata(new SqlColumnMeta(pMetaInfo));
            }
        }

        /// <summary>
        /// The type code depends only on the operator: 16 for CONCAT and 8 otherwise. Length,
        /// precision and scale then follow from that code alone.
        /// </summary>
        private void SetOperationColumnMeta(int pOrdinalPosition, SqlColumn pColumn) {
            int pDataType;
            SqlOperationExpression pOpExpr = (SqlOperationExpression)((SqlOperationColumn)pColumn).GetExpr();
            if(pOpExpr.GetOperator() == SqlOperationType.CONCAT){
                pDataType = 16;
            } else{
                pDataType = 8;
            }
            int[] pLengthAndPrecAndScale = DataTypeSizes.GetLengthPrecisionScale(pDataType, null, null);

            MetaInfo pMetaInfo = new MetaInfo(pOrdinalPosition, "", "", "", "", pColumn.GetAlias(), pColumn.GetAlias(), pDataType, 0, pLengthAndPrecAndScale[0], pLengthAndPrecAndScale[1], pLengthAndPrecAndScale[2], false, false, false, false, true, false, false, "This column ia automatically generated and maps to a operation column.", null, null);

            pColumn.SetMetadata(new SqlColumnMeta(pMetaInfo));
        }



    }
}
