using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <summary>
	/// A CRM calendar event (call-back). IsAllDay is an int flag; a DeleteDate later than
	/// DateTime.MinValue marks an event deleted on the server.
	/// </summary>
	[Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class CallBackEvent
	{
		private int callBackIDField;

		private int companyIDField;

		private int rECDNOField;

		private string eventNameField;

		private DateTime callBackStartField;

		private DateTime callBackEndField;

		private int isAllDayField;

		private int allDayStartYearField;

		private int allDayStartMonthField;

		private int allDayStartDayField;

		private int allDayDurationField;

		private string attendeeListField;

		private int isDoneField;

		private string eventLocationField;

		private string eventDescriptionField;

		private int liveStatusField;

		private DateTime deleteDateField;

		private DateTime lastUpdatedField;

		private string synchIDField;

		private SynchStatus statusField;

		private DateTime lastSynchDateField;

		private bool isRecurringField;

		private DateTime originalDateField;

		private DateTime patternStartDateField;

		private DateTime patternEndDateField;

		private bool noEndDateField;

		private int occurrencesField;

		private int intervalField;

		private int instanceField;

		private int dayOfMonthField;

		private int dayOfWeekMaskField;

		private int monthOfYearField;

		private int recurrenceTypeField;

		private string occurrenceMapField;

		private string exceptionMapField;

		public int CallBackID
		{
			get
			{
				return callBackIDField;
			}
			set
			{
				callBackIDField = value;
			}
		}

		public int CompanyID
		{
			get
			{
				return companyIDField;
			}
			set
			{
				companyIDField = value;
			}
		}

		public int RECDNO
		{
			get
			{
				return rECDNOField;
			}
			set
			{
				rECDNOField = value;
			}
		}

		public string EventName
		{
			get
			{
				return eventNameField;
			}
			set
			{
				eventNameField = value;
			}
		}

		public DateTime CallBackStart
		{
			get
			{
				return callBackStartField;
			}
			set
			{
				callBackStartField = value;
			}
		}

		public DateTime CallBackEnd
		{
			get
			{
				return callBackEndField;
			}
			set
			{
				callBackEndField = value;
			}
		}

		public int IsAllDay
		{
			get
			{
				return isAllDayField;
			}
			set
			{
				isAllDayField = value;
			}
		}

		public int AllDayStartYear
		{
			get
			{
				return allDayStartYearField;
			}
			set
			{
				allDayStartYearField = value;
			}
		}

		public int AllDayStartMonth
		{
			get
			{
				return allDayStartMonthField;
			}
			set
			{
				allDayStartMonthField = value;
			}
		}

		public int AllDayStartDay
		{
			get
			{
				return allDayStartDayField;
			}
			set
			{
				allDayStartDayField = value;
			}
		}

		public int AllDayDuration
		{
			get
			{
				return allDayDurationField;
			}
			set
			{
				allDayDurationField = value;
			}
		}

		public string AttendeeList
		{
			get
			{
				return attendeeListField;
			}
			set
			{
				attendeeListField = value;
			}
		}

		public int IsDone
		{
			get
			{
				return isDoneField;
			}
			set
			{
				isDoneField = value;
			}
		}

		public string EventLocation
		{
			get
			{
				return eventLocationField;
			}
			set
			{
				eventLocationField = value;
			}
		}

		public string EventDescription
		{
			get
			{
				return eventDescriptionField;
			}
			set
			{
				eventDescriptionField = value;
			}
		}

		public int LiveStatus
		{
			get
			{
				return liveStatusField;
			}
			set
			{
				liveStatusField = value;
			}
		}

		public DateTime DeleteDate
		{
			get
			{
				return deleteDateField;
			}
			set
			{
				deleteDateField = value;
			}
		}

		public DateTime LastUpdated
		{
			get
			{
				return lastUpdatedField;
			}
			set
			{
				lastUpdatedField = value;
			}
		}

		public string SynchID
		{
			get
			{
				return synchIDField;
			}
			set
			{
				synchIDField = value;
			}
		}

		public SynchStatus Status
		{
			get
			{
				return statusField;
			}
			set
			{
				statusField = value;
			}
		}

		public DateTime LastSynchDate
		{
			get
			{
				return lastSynchDateField;
			}
			set
			{
				lastSynchDateField = value;
			}
		}

		public bool IsRecurring
		{
			get
			{
				return isRecurringField;
			}
			set
			{
				isRecurringField = value;
			}
		}

		public DateTime OriginalDate
		{
			get
			{
				return originalDateField;
			}
			set
			{
				originalDateField = value;
			}
		}

		public DateTime PatternStartDate
		{
			get
			{
				return patternStartDateField;
			}
			set
			{
				patternStartDateField = value;
			}
		}

		public DateTime PatternEndDate
		{
			get
			{
				return patternEndDateField;
			}
			set
			{
				patternEndDateField = value;
			}
		}

		public bool NoEndDate
		{
			get
			{
				return noEndDateField;
			}
			set
			{
				noEndDateField = value;
			}
		}

		public int Occurrences
		{
			get
			{
				return occurrencesField;
			}
			set
			{
				occurrencesField = value;
			}
		}

		public int Interval
		{
			get
			{
				return intervalField;
			}
			set
			{
				intervalField = value;
			}
		}

		public int Instance
		{
			get
			{
				return instanceField;
			}
			set
			{
				instanceField = value;
			}
		}

		public int DayOfMonth
		{
			get
			{
				return dayOfMonthField;
			}
			set
			{
				dayOfMonthField = value;
			}
		}

		public int DayOfWeekMask
		{
			get
			{
				return dayOfWeekMaskField;
			}
			set
			{
				dayOfWeekMaskField = value;
			}
		}

		public int MonthOfYear
		{
			get
			{
				return monthOfYearField;
			}
			set
			{
				monthOfYearField = value;
			}
		}

		public int RecurrenceType
		{
			get
			{
				return recurrenceTypeField;
			}
			set
			{
				recurrenceTypeField = value;
			}
		}

		public string OccurrenceMap
		{
			get
			{
				return occurrenceMapField;
			}
			set
			{
				occurrenceMapField = value;
			}
		}

		public string ExceptionMap
		{
			get
			{
				return exceptionMapField;
			}
			set
			{
				exceptionMapField = value;
			}
		}
	}
}
