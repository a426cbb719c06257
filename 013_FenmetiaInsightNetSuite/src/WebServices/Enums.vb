' Enumerations for the NetSuite SOAP schema, each marked Serializable and tagged with an
' XmlTypeAttribute that names the XML namespace its type belongs to, so XmlSerializer reads and
' writes them by member name. No member carries an XmlEnumAttribute, so the member name is the
' exact text written and parsed. Every enum here except AsyncStatusType spells its members with a
' leading underscore that is part of that text, so renaming a member changes the XML. Integer
' values follow declaration order from 0 and bear no relation to the words:
' BillingScheduleRepeatEvery._6 is 4, and CalendarEventReminderMinutes._5minutes is 15 while
' _12hours is 3.
Namespace WebServices

''' <summary>
''' The same Serializable and XmlTypeAttribute pair sits on each enum below, and only the Namespace
''' string varies; XmlSerializer uses it to qualify the type's name, so changing it alters the XML.
''' A field of this type that is never assigned holds 0, which is _accountsPayable, so "not set"
''' can't be told apart from the first member by value alone. The underscore form also lets names
''' such as _1, _private and _global compile, since a VB identifier can't start with a digit and
''' Private and Global are keywords.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum AccountType
    
    '''<remarks/>
    _accountsPayable
    
    '''<remarks/>
    _accountsReceivable
    
    '''<remarks/>
    _bank
    
    '''<remarks/>
    _costOfGoodsSold
    
    '''<remarks/>
    _creditCard
    
    '''<remarks/>
    _deferredExpense
    
    '''<remarks/>
    _deferredRevenue
    
    '''<remarks/>
    _equity
    
    '''<remarks/>
    _expense
    
    '''<remarks/>
    _fixedAsset
    
    '''<remarks/>
    _income
    
    '''<remarks/>
    _longTermLiability
    
    '''<remarks/>
    _nonPosting
    
    '''<remarks/>
    _otherAsset
    
    '''<remarks/>
    _otherCurrentAsset
    
    '''<remarks/>
    _otherCurrentLiability
    
    '''<remarks/>
    _otherExpense
    
    '''<remarks/>
    _otherIncome
    
    '''<remarks/>
    _statistical
    
    '''<remarks/>
    _unbilledReceivable
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum AccountingBookStatus
    
    '''<remarks/>
    _active
    
    '''<remarks/>
    _inactive
    
    '''<remarks/>
    _pending
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.common_2023_1.platform.webservices.netsuite.com")>  _
Public Enum AlcoholRecipientType
    
    '''<remarks/>
    _consumer
    
    '''<remarks/>
    _licensee
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum AssemblyItemEffectiveBomControl
    
    '''<remarks/>
    _effectiveDate
    
    '''<remarks/>
    _revisionControl
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.core_2023_1.platform.webservices.netsuite.com")>  _
Public Enum AsyncStatusType
    
    '''<remarks/>
    failed
    
    '''<remarks/>
    finishedWithErrors
    
    '''<remarks/>
    pending
    
    '''<remarks/>
    processing
    
    '''<remarks/>
    finished
    
    '''<remarks/>
    retry
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.common_2023_1.platform.webservices.netsuite.com")>  _
Public Enum AvsMatchCode
    
    '''<remarks/>
    _n
    
    '''<remarks/>
    _x
    
    '''<remarks/>
    _y
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.relationships_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingAccountFrequency
    
    '''<remarks/>
    _annually
    
    '''<remarks/>
    _custom
    
    '''<remarks/>
    _daily
    
    '''<remarks/>
    _endOfPeriod
    
    '''<remarks/>
    _everyFourWeeks
    
    '''<remarks/>
    _everyThreeYears
    
    '''<remarks/>
    _everyTwoMonths
    
    '''<remarks/>
    _everyTwoWeeks
    
    '''<remarks/>
    _everyTwoYears
    
    '''<remarks/>
    _hourly
    
    '''<remarks/>
    _monthly
    
    '''<remarks/>
    _never
    
    '''<remarks/>
    _oneTime
    
    '''<remarks/>
    _quarterly
    
    '''<remarks/>
    _startOfPeriod
    
    '''<remarks/>
    _twiceAMonth
    
    '''<remarks/>
    _twiceAYear
    
    '''<remarks/>
    _weekly
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleFrequency
    
    '''<remarks/>
    _annually
    
    '''<remarks/>
    _custom
    
    '''<remarks/>
    _daily
    
    '''<remarks/>
    _endOfPeriod
    
    '''<remarks/>
    _monthly
    
    '''<remarks/>
    _never
    
    '''<remarks/>
    _oneTime
    
    '''<remarks/>
    _quarterly
    
    '''<remarks/>
    _startOfPeriod
    
    '''<remarks/>
    _weekly
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleMonthDow
    
    '''<remarks/>
    _sunday
    
    '''<remarks/>
    _monday
    
    '''<remarks/>
    _tuesday
    
    '''<remarks/>
    _wednesday
    
    '''<remarks/>
    _thursday
    
    '''<remarks/>
    _friday
    
    '''<remarks/>
    _saturday
    
    '''<remarks/>
    _day
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleMonthDowim
    
    '''<remarks/>
    _first
    
    '''<remarks/>
    _second
    
    '''<remarks/>
    _third
    
    '''<remarks/>
    _fourth
    
    '''<remarks/>
    _last
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleRecurrenceMode
    
    '''<remarks/>
    _dom
    
    '''<remarks/>
    _dowim
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleRecurrencePattern
    
    '''<remarks/>
    _anniversaryBillDate
    
    '''<remarks/>
    _fixedBillDate
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleRecurrenceRecurrenceUnits
    
    '''<remarks/>
    _custom
    
    '''<remarks/>
    _days
    
    '''<remarks/>
    _months
    
    '''<remarks/>
    _weeks
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleRepeatEvery
    
    '''<remarks/>
    _1
    
    '''<remarks/>
    _2
    
    '''<remarks/>
    _3
    
    '''<remarks/>
    _4
    
    '''<remarks/>
    _6
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleType
    
    '''<remarks/>
    _chargeBased
    
    '''<remarks/>
    _fixedBidInterval
    
    '''<remarks/>
    _fixedBidMilestone
    
    '''<remarks/>
    _standard
    
    '''<remarks/>
    _timeAndMaterials
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleYearDow
    
    '''<remarks/>
    _sunday
    
    '''<remarks/>
    _monday
    
    '''<remarks/>
    _tuesday
    
    '''<remarks/>
    _wednesday
    
    '''<remarks/>
    _thursday
    
    '''<remarks/>
    _friday
    
    '''<remarks/>
    _saturday
    
    '''<remarks/>
    _day
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleYearDowim
    
    '''<remarks/>
    _first
    
    '''<remarks/>
    _second
    
    '''<remarks/>
    _third
    
    '''<remarks/>
    _fourth
    
    '''<remarks/>
    _last
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleYearDowimMonth
    
    '''<remarks/>
    _january
    
    '''<remarks/>
    _february
    
    '''<remarks/>
    _march
    
    '''<remarks/>
    _april
    
    '''<remarks/>
    _may
    
    '''<remarks/>
    _june
    
    '''<remarks/>
    _july
    
    '''<remarks/>
    _august
    
    '''<remarks/>
    _september
    
    '''<remarks/>
    _october
    
    '''<remarks/>
    _november
    
    '''<remarks/>
    _december
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum BillingScheduleYearMonth
    
    '''<remarks/>
    _january
    
    '''<remarks/>
    _february
    
    '''<remarks/>
    _march
    
    '''<remarks/>
    _april
    
    '''<remarks/>
    _may
    
    '''<remarks/>
    _june
    
    '''<remarks/>
    _july
    
    '''<remarks/>
    _august
    
    '''<remarks/>
    _september
    
    '''<remarks/>
    _october
    
    '''<remarks/>
    _november
    
    '''<remarks/>
    _december
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.financial_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum BudgetBudgetType
    
    '''<remarks/>
    _global
    
    '''<remarks/>
    _local
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.scheduling_2023_1.activities.webservices.netsuite.com")>  _
Public Enum CalendarEventAccessLevel
    
    '''<remarks/>
    _private
    
    '''<remarks/>
    _public
    
    '''<remarks/>
    _showAsBusy
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.scheduling_2023_1.activities.webservices.netsuite.com")>  _
Public Enum CalendarEventAttendeeAttendance
    
    '''<remarks/>
    _optional
    
    '''<remarks/>
    _required
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.core_2023_1.platform.webservices.netsuite.com")>  _
Public Enum CalendarEventAttendeeResponse
    
    '''<remarks/>
    _accepted
    
    '''<remarks/>
    _declined
    
    '''<remarks/>
    _noResponse
    
    '''<remarks/>
    _tentative
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.scheduling_2023_1.activities.webservices.netsuite.com")>  _
Public Enum CalendarEventReminderMinutes
    
    '''<remarks/>
    _none
    
    '''<remarks/>
    _0minutes
    
    '''<remarks/>
    _10minutes
    
    '''<remarks/>
    _12hours
    
    '''<remarks/>
    _15minutes
    
    '''<remarks/>
    _1day
    
    '''<remarks/>
    _1hour
    
    '''<remarks/>
    _1week
    
    '''<remarks/>
    _2days
    
    '''<remarks/>
    _2hours
    
    '''<remarks/>
    _30minutes
    
    '''<remarks/>
    _3days
    
    '''<remarks/>
    _3hours
    
    '''<remarks/>
    _4hours
    
    '''<remarks/>
    _5hours
    
    '''<remarks/>
    _5minutes
    
    '''<remarks/>
    _8hours
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.scheduling_2023_1.activities.webservices.netsuite.com")>  _
Public Enum CalendarEventReminderType
    
    '''<remarks/>
    _none
    
    '''<remarks/>
    _eMail
    
    '''<remarks/>
    _popupWindow
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.scheduling_2023_1.activities.webservices.netsuite.com")>  _
Public Enum CalendarEventStatus
    
    '''<remarks/>
    _canceled
    
    '''<remarks/>
    _completed
    
    '''<remarks/>
    _confirmed
    
    '''<remarks/>
    _tentative
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.marketing_2023_1.lists.webservices.netsuite.com")>  _
Public Enum CampaignCampaignDirectMailStatus
    
    '''<remarks/>
    _completed
    
    '''<remarks/>
    _execute
    
    '''<remarks/>
    _inProgress
    
    '''<remarks/>
    _notStarted
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.marketing_2023_1.lists.webservices.netsuite.com")>  _
Public Enum CampaignCampaignEmailStatus
    
    '''<remarks/>
    _execute
    
    '''<remarks/>
    _inProgress
    
    '''<remarks/>
    _notStarted
    
    '''<remarks/>
    _sent
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.marketing_2023_1.lists.webservices.netsuite.com")>  _
Public Enum CampaignCampaignEventStatus
    
    '''<remarks/>
    _completed
    
    '''<remarks/>
    _execute
    
    '''<remarks/>
    _inProgress
    
    '''<remarks/>
    _notStarted
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.marketing_2023_1.lists.webservices.netsuite.com")>  _
Public Enum CampaignChannelEventType
    
    '''<remarks/>
    _directMail
    
    '''<remarks/>
    _email
    
    '''<remarks/>
    _integration
    
    '''<remarks/>
    _other
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.marketing_2023_1.lists.webservices.netsuite.com")>  _
Public Enum CampaignResponseResponse
    
    '''<remarks/>
    _bounced
    
    '''<remarks/>
    _clickedThru
    
    '''<remarks/>
    _purchased
    
    '''<remarks/>
    _received
    
    '''<remarks/>
    _responded
    
    '''<remarks/>
    _sent
    
    '''<remarks/>
    _subscribed
    
    '''<remarks/>
    _unsubscribed
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.customers_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum CashRefundHandlingMode
    
    '''<remarks/>
    _process
    
    '''<remarks/>
    _recordExternalEvent
    
    '''<remarks/>
    _saveOnly
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.customers_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum CashRefundPaymentOperation
    
    '''<remarks/>
    _authorization
    
    '''<remarks/>
    _capture
    
    '''<remarks/>
    _sale
    
    '''<remarks/>
    _refund
    
    '''<remarks/>
    _credit
    
    '''<remarks/>
    _refresh
    
    '''<remarks/>
    _void
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.sales_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum CashSaleHandlingMode
    
    '''<remarks/>
    _process
    
    '''<remarks/>
    _recordExternalEvent
    
    '''<remarks/>
    _saveOnly
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.sales_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum CashSalePaymentOperation
    
    '''<remarks/>
    _authorization
    
    '''<remarks/>
    _capture
    
    '''<remarks/>
    _sale
    
    '''<remarks/>
    _refund
    
    '''<remarks/>
    _credit
    
    '''<remarks/>
    _refresh
    
    '''<remarks/>
    _void
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.customers_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum ChargeStage
    
    '''<remarks/>
    _hold
    
    '''<remarks/>
    _nonBillable
    
    '''<remarks/>
    _processed
    
    '''<remarks/>
    _ready
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.customers_2023_1.transactions.webservices.netsuite.com")>  _
Public Enum ChargeUse
    
    '''<remarks/>
    _actual
    
    '''<remarks/>
    _forecast
End Enum

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:types.accounting_2023_1.lists.webservices.netsuite.com")>  _
Public Enum ConsolidatedRate
    
    '''<remarks/>
    _average
    
    '''<remarks/>
    _current
    
    '''<remarks/>
    _historical
End Enum

End Namespace
' A second copy of NetSuiteReferenceType; the one in UploadManager.vb is built.
#If False Then
''' <summary>
''' The condition is the literal False, so this block is never compiled and these members have no
''' effect on the build. Turning it on would declare the type outside the WebServices namespace, and
''' it would collide with any other declaration of the same name there.
''' </summary>
Public Enum NetSuiteReferenceType
    ''' <summary>
    ''' If the block were enabled, Name would be 0, and therefore the value of any unassigned field
    ''' of this type.
    ''' </summary>
    Name
    ''' <summary>
    ''' InternalId would be 1 and ExternalId 2, in declaration order.
    ''' </summary>
    InternalId
    ExternalId
End Enum
#End If
