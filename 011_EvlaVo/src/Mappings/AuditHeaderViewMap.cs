/*
 * Returns, as AuditHeaderView rows, the ids of employees who have an AuditHeader entry dated on or
 * after :pChangeSince, either for the employee row itself or for a row in one of the
 * employee-related tables named in the query. Each union branch filters AuditHeader by TableName,
 * matches TableIdentification to that table's id, and follows the table's EmployeeId to employee;
 * the last branch matches the employee id directly. UNION drops repeats, so an employee changed in
 * several tables appears once, and order by 1 sorts by that id. The view's public properties are
 * then bound by reflection, with names beginning "Id" used as the identifier.
 */
using EvlaVo.Utils;
using FluentNHibernate;
using FluentNHibernate.Mapping;
using System;

namespace EvlaVo.Mappings
{
    /// <summary>
    /// Read-only entity backed by the query below; its SQL references the named parameters
    /// :pChangeSince and :pTerm, so both need values whenever this entity is queried.
    /// </summary>
    public class AuditHeaderViewMap: ClassMap<AuditHeaderView>
    {
        /// <summary>
        /// In every branch, :pTerm = 1 lets both terminated and current employees through, while
        /// any other value passes only employees whose TerminateDate is null. For example, an
        /// employee with a TerminateDate and a leave audit row after :pChangeSince is returned when
        /// :pTerm is 1 but not when it is 0. Because the joins are inner, an audit row whose target
        /// row or employee no longer exists adds nothing, and TableIdentification &gt; 0 drops
        /// audit rows without a positive key.
        /// </summary>
        public AuditHeaderViewMap()
        {


            // get employees wher employee has a change after change date
            String lSql = @"				
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPLEAVE on EMPLEAVE.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPLEAVE.EmployeeId
WHERE  TableName =  'EMPLEAVE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPBANK on EMPBANK.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPBANK.EmployeeId
WHERE  TableName =  'EMPBANK' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPDEPART on EMPDEPART.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPDEPART.EmployeeId
WHERE  TableName =  'EMPDEPART' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPGPCERTALLOW on EMPGPCERTALLOW.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPGPCERTALLOW.EmployeeId
WHERE  TableName =  'EMPGPCERTALLOW' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPGPCERT on EMPGPCERT.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPGPCERT.EmployeeId
WHERE  TableName =  'EMPGPCERT' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader) 
inner join EMPLEAVEPLAN on EMPLEAVEPLAN.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPLEAVEPLAN.EmployeeId
WHERE  TableName =  'EMPLEAVEPLAN' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPEMAIL on EMPEMAIL.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPEMAIL.EmployeeId
WHERE  TableName =  'EMPEMAIL' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPPHONE on EMPPHONE.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPPHONE.EmployeeId
WHERE  TableName =  'EMPPHONE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader) 
inner join EMPPOSITION on EMPPOSITION.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPPOSITION.EmployeeId
WHERE  TableName =  'EMPPOSITION' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPSUPER on EMPSUPER.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPSUPER.EmployeeId
WHERE  TableName =  'EMPSUPER' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join EMPUNION on EMPUNION.id = AuditHeader.TableIdentification)
inner join employee on employee.id = EMPUNION.EmployeeId
WHERE  TableName =  'EMPUNION' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM ((AuditHeader)
inner join PAYSLIP on PAYSLIP.id = AuditHeader.TableIdentification)
inner join employee on employee.id = PAYSLIP.EmployeeId
WHERE  TableName =  'PAYSLIP' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
union
SELECT Employee.Id FROM AuditHeader 
inner join employee on employee.id = AuditHeader.TableIdentification
WHERE  TableName =  'EMPLOYEE' AND TableIdentification > 0 AND AuditDateTime >= :pChangeSince 
AND (((:pTerm = 1) AND (NOT TerminateDate IS NULL)) OR (TerminateDate IS NULL))
order by 1";



            // each class has its own properties so we need to hve a different reader for each class
            

            this.Subselect(lSql);
            // Every public property of the view is mapped, and no column names are given, so each
            // property name has to match a column name that the subselect produces.
            foreach (System.Reflection.PropertyInfo f in typeof(AuditHeaderView).GetProperties())
            {
                // StartsWith here is case-sensitive and checks only the prefix, so Id becomes the
                // key, while a name such as EmployeeId, which does not begin with "Id", is mapped
                // as an ordinary column.
                if (f.Name.StartsWith("Id"))
                    Id(Reveal.Member<AuditHeaderView>(f.Name));
                else
                    Map(Reveal.Member<AuditHeaderView>(f.Name));

                                             
            }
            

        }

    }
}
