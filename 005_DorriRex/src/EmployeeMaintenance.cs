/*
 * Reads, in one raw SQL statement, the full detail row of every employee that has an audit entry
 * for the employee table inside a date window. Each row is mapped onto ChangeEmployeeView. Lookup
 * tables for title, gender, addresses, pay settings, contract hours and workers' compensation are
 * joined to turn stored ids into readable codes and names. The caller supplies an open NHibernate
 * session and the two window bounds, and the list comes back already materialised.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using DorriRex.Utils;
using NHibernate;
using NHibernate.Criterion;
using NHibernate.Linq;
using WebApiViewModels.ViewModels;

namespace DorriRex
{
    public class EmployeeMaintenance
    {
        /// <summary>
        /// Changed employees are those with an audit row whose table name is _iptblEmployee,
        /// updated from fromDate to toDate.
        /// </summary>
        public static IList<ChangeEmployeeView> GetEmployeeChanges(ISession session, DateTime fromDate, DateTime toDate)
        {
            // Every lookup is a left join, so an employee whose lookup id has no matching row is
            // still returned, with null in that column. AliasToBeanResultTransformer sets
            // ChangeEmployeeView properties whose names match the column aliases, so renaming an
            // alias changes which property gets the value. Numeric flag columns are turned into
            // labels by CASE, and a value outside the listed codes gives null.
            // ContractHoursPerWeek is hours per day times days per week, for example 7.6 × 5 = 38.
            // The subquery returns each employee id once through distinct, however many audit rows
            // it has, and BETWEEN includes both bounds.
            return session.CreateSQLQuery($@"select  E.cEmpCode 'Employee Code',
		E.cSurname 'Surname',
		E.cFirstName 'FirstName',
		T.cTitle 'Title',
		G.cGender 'Gender',
		MS.cMaritalStatus 'MaritalStatus',
		E.dDateOfBirth 'DateOfBirth',
		E.dHiredDate 'HiredDate',
		case E.iAboriginalTorresStrait
			when 0 then 'Unknown'
			when 1 then 'Both'
			when 2 then 'Neither'
			when 3 then 'Declined'
			when 4 then 'Aboriginal'
		when 5 then 'Islander'
		end 'AboriginalTorresStrait',
		E.cAddress1 'Street',
		E.cAddress2 'SuburbCity',
		PHS.cStateDescription 'State',
		E.cPostCode 'Postcode',
		PHC.cCountryName 'Country',
		E.cPostalAdd1 'PostalStreet',
		E.cPostalAdd2 'PostalSuburbCity',
		POS.cStateDescription 'PostalState',
		E.cPostalPostalCode 'PostalPoscode',
		POC.cCountryName 'PostalCountry',
		E.cTelephone1 'Telephone1',
		E.cTelephone2 'Telephone2',
		EA.cEmail 'DefaultEmail',
		PG.cCode 'PayrollCompany',
		PF.cCode 'PayFrequency',
		L.cLocation 'Location',
		PP.cPayPoint 'PayPoint',
		ET.cEmploymentType 'EmploymentType',
		CA.cCostCode 'DefaultCostAccount',
		PM.cPayMethod 'PaymentMethod',
		case E.iGenerateAutopay
			when 0 then 'Yes'
			when 1 then 'No'
			when 2 then 'Suspend'
			when 3 then 'Workplanner'
		end as 'AutoPay',
		E.bTerminated as 'EmployeeTerminated',
		case
			when E.dTerminationDate < 5 then ''
			else E.dTerminationDate
		end as 'TerminationDate',
		TR.cTerminationReason as 'Termination Reason',
		CH.cCode as 'ContractHoursCode',
		CH.fHoursPerDay,
		CH.fDaysPerWeek,
		CH.fHoursPerDay * CH.fDaysPerWeek 'ContractHoursPerWeek',
		WC.cCode 'WorkersCompCode'
		
		
		
		from _iptblEmployee E

		Left Join _iptblTitle T ON E.iTitleID = T.idTitle
		Left Join _iptblGender G ON E.iGenderID = G.idGender
		Left Join _iptblMaritalStatus MS ON E.iMaritalStatusID = MS.idMaritalStatus
		left join _iptblPayerGroups PG on E.iPayerGroupID = PG.idPayer
		Left Join _btblState PHS ON E.iStateID = PHS.idState
		Left Join _btblState POS ON E.iPostalStateID = POS.idState
		Left Join _rtblCountry PHC ON E.iCountryID = PHC.idCountry
		Left Join _rtblCountry POC ON E.iPostalCountryID = POC.idCountry
		left join _iptblLocations L ON E.iLocationID = L.idLocation
		left join _iptblEmploymentTypes ET ON E.iEmploymentTypeID = ET.idEmploymentType
		left join _iptblPayPoints PP ON E.iPayPointID = PP.idPayPoint
		left join _iptblEmployeeEmail EA ON E.idEmployee = EA.iEmployeeID and E.iDefaultEmail = EA.idEmail
		left join _iptblCostAccounts CA ON CA.idCostAccount = E.iDefaultCostAccount
		left join _iptblTerminationReason TR on TR.idTerminationReason = E.iTerminationReasonID
		left join _iptblPayFrequencies PF ON E.iPayFrequencyID = PF.idPayFrequency
		left join _iptblContractHours CH on CH.idContractHours = E.iContractHoursID 
		left join _iptblPayMethod PM ON PM.idPayMethod = E.iPayMethodID
		left join _iptblWorkmansComp WC on WC.idWorkmansComp = E.iWorkmansCompID"
+ @" where idEmployee in (select distinct cast(cTableID as integer) id
                       from _etblAudit A
                       join _iptblEmployee E
                         on E.idEmployee = A.cTableID 
                        and A.cTableName = '_iptblEmployee'
                        and A.dUpdateDate between :pFromDate and :pToDate);").SetParameter("pFromDate", fromDate).SetParameter("pToDate", toDate).SetResultTransformer(new NHibernate.Transform.AliasToBeanResultTransformer(typeof(ChangeEmployeeView))).List<ChangeEmployeeView>();
        }
    }
}
