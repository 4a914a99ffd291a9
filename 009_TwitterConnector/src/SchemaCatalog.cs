/*
 * Builds a fixed set of definition scripts, held as XML text, once per process and hands them out
 * by name. The static constructor fills a two-level table: the outer level maps a provider key to
 * an inner table, and the inner table maps a script name to the full script text built from many
 * string fragments. Instance selects one inner table by provider name and wraps it in a new
 * catalog object. Lookup, Contains and GetKeys then read that inner table. No member of the class
 * adds to either table after the static constructor finishes, so callers only read what was
 * registered there.
 */
using System;

namespace Twitter.Connector {
	/// <summary>
	/// Static registry of definition scripts, keyed first by provider name and then by script name.
	/// Table scripts end in .RSD and stored-procedure scripts end in .MIROREL. All keys are stored
	/// upper-cased, and every lookup upper-cases its argument, so names match without regard to
	/// case.
	/// </summary>
	internal class SchemaCatalog {
		
		/// <summary>
		/// Private, so code outside the class cannot build a catalog directly. Instance is the one
		/// shown caller, and it attaches the provider's script table after construction.
		/// </summary>
		private SchemaCatalog() {}
		/// <summary>
		/// Runs once, before the first call to either Instance overload, as C# does for any static
		/// constructor. It builds every script string up front, so the first Instance call pays the
		/// full cost of concatenating all the fragments. Later calls reuse the finished table.
		/// </summary>
		static SchemaCatalog() {
			// One builder variable is reused for every table script. Each block assigns a new
			// StringBuilder before appending, so text from one script never carries into the next.
			System.Text.StringBuilder txt = null;
			// Assigned here rather than in its declaration. The declaration sets it to null, and
			// this assignment runs before any static member that reads it can execute.
			providers   = new IndexTable<string, IndexTable<string, string>> ();
			// XMLDB assignment for provider : Twitter
			{
				// The inner table for a single provider. The surrounding braces keep it scoped to
				// this block; it stays reachable afterwards only through providers.
				IndexTable<string, string> providerScripts	= new IndexTable<string, string> ();
				// The key is upper-cased here, and the parameterless Instance calls
				// Instance("Twitter"), which upper-cases the same literal. Both therefore produce
				// "TWITTER", and that is how the default call finds this table.
				providers.Add ("Twitter".ToUpper(),	providerScripts);
				
				// AccountSettings
				txt = new System.Text.StringBuilder ();
				// AccountSettings opens with the same root element and namespace declaration as
				// every other script. The root is closed by the last Append of this block, so the
				// fragments between must stay in order.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				// The info title uses mixed case while the registry key below is the upper-cased
				// title plus a suffix. Lookup upper-cases its argument, so "AccountSettings.rsd"
				// finds this entry.
				txt.Append ("  <mirorel:info title=\"AccountSettings\" description=\"Query account settings about the currently authenticated user.\">");
				// Screen_Name is the key column of this script and carries a columnsize of 50. The
				// other columns here are marked readonly and not required.
				txt.Append ("    <attr name=\"Screen_Name\"                 xs:type=\"string\"      readonly=\"true\"      key=\"true\"   columnsize=\"50\"   desc=\"The screen name of the currently authenticated user.\" />");
				txt.Append ("    <attr name=\"Always_Use_Https\"            xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user has specified in their user settings to always use HTTPS URLs.\"/>");
				txt.Append ("    <attr name=\"Discoverable_By_Email\"       xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user can be found by email. This can be enabled in the 'let others find me by my email address' check box.\"/>");
				txt.Append ("    <attr name=\"Discoverable_By_Mobile\"      xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user can be found by their mobile number.\"/>");
				txt.Append ("    <attr name=\"Geo_Enabled\"                 xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user has enabled adding locations to their tweets.\"/>");
				txt.Append ("    <attr name=\"Language\"                    xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The default language code for the user. For example: en.\"/>");
				txt.Append ("    <attr name=\"Protected\"                   xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user has selected the Protect My Tweets setting.\"/>");
				txt.Append ("    <attr name=\"Show_All_Inline_Media\"       xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean indicating if the user has enabled all media to be displayed in tweets.\"/>");
				// The description text is split across two literals. Once appended, the halves
				// join into one continuous sentence, so an edit that changes either half must keep
				// the joined wording intact.
				txt.Append ("    <attr name=\"Sleep_Time_Enabled\"          xs:type=\"boolean\"     readonly=\"true\"      required=\"false\"     desc=\"A boolean ");
				txt.Append ("indicating if the user has selected to turn off updates during certain hours if they have added a mobile phone to their account.\"/>");
				txt.Append ("    <attr name=\"Sleep_Time_Start_Time\"       xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The start time for the range when Twitter updates will not be submitted to the user's mobile phone.\"/>");
				txt.Append ("    <attr name=\"Sleep_Time_End_Time\"         xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"An ending time for the range when Twitter updates will not be submitted to the user's mobile phone.\"/>");
				txt.Append ("    <attr name=\"Time_Zone_Name\"              xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The name of the time zone the user is located in.\"/>");
				txt.Append ("    <attr name=\"Time_Zone_TZInfo_Name\"       xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"A more specific location for the time zone the user is located in.\"/>");
				// Time_Zone_Utc_Offset is the single int-typed column in this script; the other
				// columns are typed string or boolean.
				txt.Append ("    <attr name=\"Time_Zone_Utc_Offset\"        xs:type=\"int\"         readonly=\"true\"      required=\"false\"     desc=\"The Coordinated Universal Time offset in seconds from GMT.\"/>");
				// Trend_Location is flagged as an aggregate and given a relative path of
				// /trend_location, the pattern later scripts use for their nested collections.
				txt.Append ("    <attr name=\"Trend_Location\"              xs:type=\"string\"      readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/trend_location\"   desc=\"An XML aggregate of trending locations for the user.\"/>");
				// This fragment holds only spaces. It sits between elements, so it adds whitespace
				// and nothing else.
				txt.Append ("     ");
				txt.Append ("  </mirorel:info>");
				// The GET block opens after the info block has closed. Here the operation name is
				// set inside the GET block rather than before it.
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The set comes before the call element, so the operation name is already in place
				// when the call runs.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterAccountSettings\"/>");
				// The call writes its result into an item named out, and the push nested inside
				// the call names that same item.
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				// This closes the GET block. The next Append closes the root opened at the top,
				// and dropping either tag would leave the XML unbalanced.
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registers the finished text under its upper-cased name with the .RSD suffix.
				// Lookup needs the suffix: "AccountSettings" alone upper-cases to
				// "ACCOUNTSETTINGS" and finds nothing.
				providerScripts.Add ("ACCOUNTSETTINGS.RSD",	txt.ToString ());
				
				//-------------------------------------------------------------
				// AdAccounts
				txt = new System.Text.StringBuilder ();
				// AdAccounts is the script that later scripts point at through
				// references="AdAccounts.Id", including AdAvailableAudiences, AdCampaigns,
				// AdFundingInstruments, AdInsights, AdLineItems, AdPromotedTweets and AdStats.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				// Title and description for the account list. The registry key further down
				// repeats the title upper-cased.
				txt.Append ("  <mirorel:info title=\"AdAccounts\" description=\"Retrieve all of the advertising-enabled accounts the authenticating user has access to.\">");
				// The literal starts with a tab escape. Inside the joined XML that tab is
				// whitespace before the element, so it has no effect on the attribute values.
				txt.Append ("\t    <attr name=\"Id\"             xs:type=\"string\"      key=\"true\"                                                    desc=\"The unique identifier of the ad account.\" />");
				txt.Append ("    <attr name=\"Name\"                  xs:type=\"string\"                                                             desc=\"The name of the account.\" />");
				// ApprovalStatus carries an other:outputname of Approval_Status. The column name
				// and that value differ in underscores and case, so renaming either one breaks the
				// pairing.
				txt.Append ("    <attr name=\"ApprovalStatus\"        xs:type=\"string\"                      other:outputname=\"Approval_Status\"     desc=\"Indicates if this account is eligible for promoting. One of the following values: ACCEPTED, UNDER_REVIEW, or REJECTED. \" />");
				// CreatedAt and the datetime columns after it each carry an other:outputname
				// spelled with underscores, for example Created_At.
				txt.Append ("    <attr name=\"CreatedAt\"             xs:type=\"datetime\"                    other:outputname=\"Created_At\"          desc=\"The time when the account was created.\" />");
				txt.Append ("    <attr name=\"UpdatedAt\"             xs:type=\"datetime\"                    other:outputname=\"Updated_At\"          desc=\"The time of the last change of the properties of this account.\" />");
				txt.Append ("    <attr name=\"Timezone\"              xs:type=\"string\"                                                             desc=\"Time zone selected on account setup. Each campaign will run in this timezone.\" />");
				// TimezoneSwitchAt follows the same pattern, pairing with Timezone_Switch_At.
				txt.Append ("    <attr name=\"TimezoneSwitchAt\"      xs:type=\"datetime\"                    other:outputname=\"Timezone_Switch_At\"  desc=\"The time of the last timezone switch.\" />");
				txt.Append ("    <attr name=\"Deleted\"               xs:type=\"boolean\"                                                            desc=\"Whether the account is deleted.\" />");
				// Salt is a plain string column without an other:outputname, like Name and
				// Timezone.
				txt.Append ("    <attr name=\"Salt\"                  xs:type=\"string\"                                                             desc=\"Random string used to uniquely identify an account.\" />");
				// Whitespace only, placed before the input element.
				txt.Append ("             ");
				// IncludeDeleted is declared as an input with a default of false. The same input
				// declaration appears in AdCampaigns, AdFundingInstruments, AdLineItems and
				// AdPromotedTweets.
				txt.Append ("    <input name=\"IncludeDeleted\"            desc=\"Boolean used for including or not the deleted accounts.\" default=\"false\"/>");
				txt.Append ("       ");
				// Closes the info block. The two set elements that follow sit outside the GET
				// block.
				txt.Append ("  </mirorel:info>");
				// EntityType is set to accounts. Four other ad scripts use the same layout with
				// campaigns, funding_instruments, line_items and promoted_tweets.
				txt.Append ("    <mirorel:set attr=\"EntityType\"              value=\"accounts\" />");
				// The operation name twitterAdGetEntity is shared by those five ad scripts, so
				// EntityType is the value that tells their requests apart.
				txt.Append ("  <mirorel:set attr=\"operationname\"           value=\"twitterAdGetEntity\"/>");
				// Here the GET block holds only the call and push, because both sets were placed
				// before it.
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// Closes the root element opened at the top of this block.
				txt.Append ("  </mirorel:script>");
				// Registered as ADACCOUNTS.RSD. Lookup of "adaccounts.rsd" upper-cases to that key
				// and returns this text.
				providerScripts.Add ("ADACCOUNTS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdAvailableAudiences
				txt = new System.Text.StringBuilder ();
				// AdAvailableAudiences lists audience entries for an ad account, using its own
				// operation name instead of the shared entity operation.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdAvailableAudiences\" description=\"Query available audiences for this account.\">");
				// AccountId references AdAccounts.Id, linking this script's rows to the account
				// script registered just above.
				txt.Append ("    <attr name=\"AccountId\"           xs:type=\"string\"   references=\"AdAccounts.Id\"           desc=\"Id of the advertising account to work with.\" />");
				// AudienceType maps to audience_type through other:outputname. AdInsights points
				// at this column through references="AdAvailableAudiences.AudienceType".
				txt.Append ("    <attr name=\"AudienceType\"        xs:type=\"string\"   other:outputname=\"audience_type\"     desc=\"A group which includes certain users based on location and activity. There are three types of audiences: ALL_ON_TWITTER is an audience type that includes all users in the United States. ORGANIC is an audience type that includes the set of users who have interacted with organic content belonging to the full promotable (primary) user of the ads account. CAMPAIGN is an audience type that includes the set of users who have interacted with past campaigns.\" />");
				// InteractionTypes pairs with interaction_types in the same way.
				txt.Append ("    <attr name=\"InteractionTypes\"    xs:type=\"string\"   other:outputname=\"interaction_types\" desc=\"How the audience interacted with the ad. Your reached audience refers to users who are viewing your campaign, while your engaged audience includes the users who are actively engaging (responding to, favoriting, and retweeting) with your ads. Data on users who have converted in the past is available if the ads account has conversion tracking.\" />");
				// AudienceValue pairs with audience_value.
				txt.Append ("    <attr name=\"AudienceValue\"       xs:type=\"string\"   other:outputname=\"audience_value\"    desc=\"The identifier (Id) of the available audience set requested. Availability depends on the AudienceType.\" />");
				// This info block declares no inputs, unlike the account and campaign scripts.
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// Unlike the entity scripts, the operation name is set inside the GET block, just
				// before the call.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterAdAvailableAudiences\"/>");
				// Whitespace only, placed between the set and the call.
				txt.Append ("        ");
				// The call and push use the same out item as the other table scripts.
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// Closes the root after the GET block closed on the previous fragment.
				txt.Append ("  </mirorel:script>");
				// Registered as ADAVAILABLEAUDIENCES.RSD.
				providerScripts.Add ("ADAVAILABLEAUDIENCES.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdCampaigns
				txt = new System.Text.StringBuilder ();
				// AdCampaigns lists campaigns and uses the shared entity operation with EntityType
				// set to campaigns.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdCampaigns\" description=\"Retrieve details for some or all campaigns associated with the current account.\">");
				// Id is the key. AdLineItems points back at it through
				// references="AdCampaigns.Id".
				txt.Append ("        <attr name=\"Id\"                                         xs:type=\"string\"       key=\"true\"                                           desc=\"The unique identifier of the campaign. Used to identify a specific campaign.\" />");
				// AccountId references AdAccounts.Id, the same link used in the other ad scripts.
				txt.Append ("      <attr name=\"AccountId\"                                  xs:type=\"string\"       references=\"AdAccounts.Id\"                           desc=\"Id of the advertising account to work with.\" />");
				txt.Append ("      <attr name=\"Name\"                                       xs:type=\"string\"                                                            desc=\"The name of the campaign.\" />");
				// CreatedAt pairs with created_at. This script uses lower-case outputname values,
				// while AdAccounts uses Created_At.
				txt.Append ("      <attr name=\"CreatedAt\"                                  xs:type=\"datetime\"     other:outputname=\"created_at\"                        desc=\"The time when campaign was created.\" />");
				txt.Append ("      <attr name=\"UpdatedAt\"                                  xs:type=\"datetime\"     other:outputname=\"updated_at\"                        desc=\"The time of the last change of the properties of this campaign.\" />");
				txt.Append ("      <attr name=\"StartTime\"                                  xs:type=\"datetime\"     other:outputname=\"start_time\"                        desc=\"The time when the campaign started serving.\"/>");
				txt.Append ("      <attr name=\"EndTime\"                                    xs:type=\"datetime\"     other:outputname=\"end_time\"                          desc=\"The time when the campaign stopped serving.\" />");
				// EntityStatus pairs with Entity_status, spelled with a capital E. AdLineItems and
				// AdPromotedTweets use the same spelling.
				txt.Append ("      <attr name=\"EntityStatus\"                               xs:type=\"string\"       other:outputname=\"Entity_status\"                     desc=\"The status for this entity: ACTIVE, DRAFT, and PAUSED.\" />");
				// TotalBudget is typed long and pairs with total_budget_amount_local_micro. Its
				// description is split mid-word across this literal and the next, and the halves
				// join back into one word.
				txt.Append ("      <attr name=\"TotalBudget\"                                xs:type=\"long\"         other:outputname=\"total_budget_amount_local_micro\"   desc=\"The total budget the user h");
				txt.Append ("as set for this campaign.\" />");
				// DailyBudget pairs with daily_budget_amount_local_micro and is also typed long.
				txt.Append ("      <attr name=\"DailyBudget\"                                xs:type=\"long\"         other:outputname=\"daily_budget_amount_local_micro\"   desc=\"Daily budget limit to spend on this campaign.\" />");
				txt.Append ("      <attr name=\"Currency\"                                   xs:type=\"string\"                                                            desc=\"Default currency.\" />");
				// FundingInstrumentId pairs with funding_instrument_id. It holds the identifier of
				// a row from the AdFundingInstruments script.
				txt.Append ("      <attr name=\"FundingInstrumentId\"                        xs:type=\"string\"       other:outputname=\"funding_instrument_id\"             desc=\"The Id which identifies the funding instrument used to get the budget for this campaign.\" />");
				// StandardDelivery is typed string and pairs with standard_delivery.
				txt.Append ("      <attr name=\"StandardDelivery\"                           xs:type=\"string\"       other:outputname=\"standard_delivery\"                 desc=\"If true, this field specifies an even spend rate throughout the day. Otherwise impressions will be served and engagements will be generated as quickly as possible until your daily budget is exhausted, which may be quite early on in the day, depending on targeting and competition. This is called accelerated delivery.\" />");
				// Deleted is a boolean column without an outputname.
				txt.Append ("      <attr name=\"Deleted\"                                    xs:type=\"boolean\"                                                           desc=\"Indicates if this campaign is deleted and not serving anymore.\" />");
				// The IncludeDeleted input, with a default of false, sits at the end of the info
				// block.
				txt.Append ("          <input name=\"IncludeDeleted\"            desc=\"Boolean used for including or not the deleted accounts.\" default=\"false\"/>");
				txt.Append ("       ");
				txt.Append ("  </mirorel:info>");
				// EntityType is set to campaigns before the shared operation name is set.
				txt.Append ("    <mirorel:set attr=\"EntityType\"              value=\"campaigns\" />");
				// The same twitterAdGetEntity operation name as AdAccounts. The EntityType value
				// set just above is the only difference between the two.
				txt.Append ("  <mirorel:set attr=\"operationname\"           value=\"twitterAdGetEntity\"/>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				// Both closing tags are in one fragment here: the first ends the GET block and the
				// second ends the root.
				txt.Append ("  </mirorel:script></mirorel:script>");
				// Registered as ADCAMPAIGNS.RSD.
				providerScripts.Add ("ADCAMPAIGNS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdFundingInstruments
				txt = new System.Text.StringBuilder ();
				// AdFundingInstruments lists funding instruments per account through the shared
				// entity operation.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdFundingInstruments\" description=\"Retrieve some or all funding instruments associated with the account specified in the path.\">");
				// A tab escape again leads the Id line; Id is the key column.
				txt.Append ("\t    <attr name=\"Id\"                    xs:type=\"string\"     key=\"true\"                                      desc=\"Identifier for a funding instrument.\" />");
				// AccountId references AdAccounts.Id.
				txt.Append ("    <attr name=\"AccountId\"             xs:type=\"string\"     references=\"AdAccounts.Id\"                      desc=\"Id of the advertising account to work with.\" />");
				txt.Append ("    <attr name=\"Type\"                  xs:type=\"string\"                                                     desc=\"A funding instrument can be one of the following types: Credit Cards, Credit Lines, Multi-Handle Credit Lines.\" />");
				txt.Append ("    <attr name=\"Description\"           xs:type=\"string\"                                                     desc=\"Exdended info for the funding instrument.\" />");
				txt.Append ("    <attr name=\"CreatedAt\"             xs:type=\"datetime\"   other:outputname=\"created_at\"                   desc=\"The time when this record was created.\" />");
				txt.Append ("    <attr name=\"UpdatedAt\"             xs:type=\"datetime\"   other:outputname=\"updated_at\"                   desc=\"The time of the last charge related to the properties of this item.\" />");
				// CreditLimit, FundedAmount and CreditRemaining are typed long and pair with
				// outputname values ending in _local_micro.
				txt.Append ("    <attr name=\"CreditLimit\"           xs:type=\"long\"       other:outputname=\"credit_limit_local_micro\"     desc=\"The credit limit in local micro.\" />");
				txt.Append ("    <attr name=\"FundedAmount\"          xs:type=\"long\"       other:outputname=\"funded_amount_local_micro\"    desc=\"The funded amount in local micro.\" />");
				txt.Append ("    <attr name=\"CreditRemaining\"       xs:type=\"long\"       other:outputname=\"credit_remaining_local_micro\" desc=\"The credit remaining in local micro.\" />");
				txt.Append ("    <attr name=\"Currency\"              xs:type=\"string\"                                                     desc=\"Default currency.\" />");
				// The split falls inside the attribute name: this literal ends with other:outputna
				// and the next begins me=. Together they read other:outputname, so neither half
				// may be edited on its own.
				txt.Append ("    <attr name=\"StartTime\"             xs:type=\"datetime\"   other:outputna");
				txt.Append ("me=\"start_time\"                   desc=\"The time when this instrument became available to use.\" />");
				// EndTime pairs with end_time, the same pattern as StartTime above it.
				txt.Append ("    <attr name=\"EndTime\"               xs:type=\"datetime\"   other:outputname=\"end_time\"                     desc=\"The time when this instrument stoped being available to use.\" />");
				// Cancelled and Deleted are both boolean columns without outputname values.
				txt.Append ("    <attr name=\"Cancelled\"             xs:type=\"boolean\"                                                    desc=\"Indicates if an instrument is canceled.\" />");
				txt.Append ("    <attr name=\"Deleted\"               xs:type=\"boolean\"                                                    desc=\"Indicates if this item is deleted and cannot be used anymore.\" />");
				txt.Append ("             ");
				// The same IncludeDeleted input with a default of false as the other entity
				// scripts.
				txt.Append ("    <input name=\"IncludeDeleted\"            desc=\"Boolean used for including or not the deleted accounts.\" default=\"false\"/>");
				txt.Append ("       ");
				txt.Append ("  </mirorel:info>");
				// EntityType is funding_instruments. The trailing spaces inside the literal are
				// whitespace between elements.
				txt.Append ("    <mirorel:set attr=\"EntityType\"              value=\"funding_instruments\" />        ");
				// The shared twitterAdGetEntity operation name.
				txt.Append ("  <mirorel:set attr=\"operationname\"           value=\"twitterAdGetEntity\"/>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as ADFUNDINGINSTRUMENTS.RSD.
				providerScripts.Add ("ADFUNDINGINSTRUMENTS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdInsights
				txt = new System.Text.StringBuilder ();
				// AdInsights returns audience breakdown rows through its own operation name.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdInsights\" description=\"Provide qualitative information about various Twitter audiences.\">");
				// AccountId references AdAccounts.Id.
				txt.Append ("    <attr name=\"AccountId\"           xs:type=\"string\"   references=\"AdAccounts.Id\"                      desc=\"The Id of the advertising account to work with.\" />");
				// Category and Type form a two-level classification; the description of Type ties
				// its values to the Category.
				txt.Append ("    <attr name=\"Category\"            xs:type=\"string\"                                                   desc=\"The top level category of the insight. For example: network_operators, interests, or devices.\" />");
				txt.Append ("    <attr name=\"Type\"                xs:type=\"string\"                                                   desc=\"This is a specific type of insight and takes values based on the parent category. For instance, for the category Devices, the type can be Android or iOS.\" />");
				// Percentage is the one decimal-typed column in this script.
				txt.Append ("    <attr name=\"Percentage\"          xs:type=\"decimal\"                                                  desc=\"The percentage of the audience which is part of this category type.\" />");
				txt.Append ("    <attr name=\"TypeValue\"           xs:type=\"string\"                                                   desc=\"The internal API value related to a specific audience type.\" />");
				// AudienceType references AdAvailableAudiences.AudienceType and carries an
				// other:default of ALL_ON_TWITTER, one of the values its description lists.
				txt.Append ("    <attr name=\"AudienceType\"        xs:type=\"string\"  references=\"AdAvailableAudiences.AudienceType\"   other:default=\"ALL_ON_TWITTER\"                  desc=\"A group which includes certain users based on location and activity. There are three types of audiences: ALL_ON_TWITTER is an AudienceType that includes all users in the United States. ORGANIC is an AudienceType that includes the set of users who have interacted with organic content belonging to the full promotable (primary) user of the ads account. CAMPAIGN is an AudienceType that includes the set of users who have interacted with past campaigns.\" />");
				// The description is split mid-word across this literal and the next, and the
				// joined text reads as one word.
				txt.Append ("    <attr name=\"AudienceValue\"       xs:type=\"string\"                                                   desc=\"The identifier (Id) of the available audience set requested. Ava");
				txt.Append ("ilability depends on the audience type. \" />");
				// InteractionType is the last column before the info block closes; this script
				// declares no inputs.
				txt.Append ("    <attr name=\"InteractionType\"     xs:type=\"string\"                                                   desc=\"The type of interaction captured for the available audience set requested. \" />");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The operation name twitterAdInsights is set inside the GET block.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterAdInsights\"/>");
				// Whitespace only.
				txt.Append ("        ");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as ADINSIGHTS.RSD.
				providerScripts.Add ("ADINSIGHTS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdLineItems
				txt = new System.Text.StringBuilder ();
				// AdLineItems lists line items through the shared entity operation with EntityType
				// set to line_items.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdLineItems\" description=\"Retrieve some or all funding instruments associated with the account specified.\">");
				// Id is the key. AdPromotedTweets points back at it through
				// references="AdLineItems.Id".
				txt.Append ("        <attr name=\"Id\"                                         xs:type=\"string\"       key=\"true\"                                           desc=\"The unique line item Id. Used to identify a specific line item.\" />");
				// AccountId references AdAccounts.Id.
				txt.Append ("      <attr name=\"AccountId\"                                  xs:type=\"string\"       references=\"AdAccounts.Id\"                           desc=\"The identifier for the leveraged account.\" />");
				// CampaignId references AdCampaigns.Id and pairs with campaign_id, tying each line
				// item to a campaign row.
				txt.Append ("      <attr name=\"CampaignId\"                                 xs:type=\"string\"       references=\"AdCampaigns.Id\" other:outputname=\"campaign_id\" desc=\"The Id of the campaign to work with.\" />");
				txt.Append ("      <attr name=\"Name\"                                       xs:type=\"string\"                                                            desc=\"A name assigned to the line item. If left blank, the name will default to Untitled.\" />");
				// TotalBudget pairs with bid_amount_local_micro. The description's example works
				// as 1.50 × 1,000,000 = 1,500,000.
				txt.Append ("      <attr name=\"TotalBudget\"                                xs:type=\"long\"         other:outputname=\"bid_amount_local_micro\"            desc=\"An number representing the bid amount associated with this line item. The currency associated with the specified funding instrument will be used. For USD, $1.50 is encoded as 1.50*1e6, or 1,500,000. \" />");
				txt.Append ("      <attr name=\"BidType\"                                    xs:type=\"string\"       other:outputname=\"bid_type\"                          desc=\"The bidding mechanism.\" />");
				txt.Append ("      <attr name=\"AutomaticallySelectBid\"                     xs:type=\"boolean\"      other:outputname=\"automatically_select_bid\"          desc=\"This boolean parameter, when set to true, will automatically optimize bidding based on daily budget and campaign flight dates. \" />");
				// The ProductType element is split just before its desc attribute, and the next
				// literal supplies that attribute.
				txt.Append ("      <attr name=\"ProductType\"                                xs:type=\"string\"       other:outputname=\"product_type\"              ");
				txt.Append ("        desc=\"The type of promoted product that this line item will contain.\" />");
				// Placements holds a comma-separated list inside a single string column.
				txt.Append ("      <attr name=\"Placements\"                                 xs:type=\"string\"                                                            desc=\"The comma-separated list of placement locations for this line item to display in. \" />");
				txt.Append ("      <attr name=\"Objective\"                                  xs:type=\"string\"                                                            desc=\"The campaign objective for this line item. \" />");
				// EntityStatus pairs with Entity_status, the same spelling as in AdCampaigns.
				txt.Append ("      <attr name=\"EntityStatus\"                               xs:type=\"string\"       other:outputname=\"Entity_status\"                     desc=\"The status for this entity: ACTIVE, DRAFT, and PAUSED.\" />");
				txt.Append ("      <attr name=\"IncludeSentiment\"                           xs:type=\"string\"       other:outputname=\"include_sentiment\"                 desc=\"Whether this line item is targeted to tweets with both positive or negative sentiment. A tweet is said to have positive or negative sentiment if the tone of the tweet is positive. This is only valid for the ProductType of PROMOTED_TWEETS and with either placements of ALL_ON_TWITTER or TWITTER_TIMELINES. Possible values: POSITIVE_ONLY (default) targets only tweets with positive sentiment;  ALL targets all tweets, including those with negative sentiment.\" />");
				// TotalBudgetAmountLocalMicro pairs with total_budget_amount_local_micro. Its
				// example works as 37.50 × 1,000,000 = 37,500,000.
				txt.Append ("      <attr name=\"TotalBudgetAmountLocalMicro\"                xs:type=\"long\"         other:outputname=\"total_budget_amount_local_micro\"   desc=\"An number representing the total budget amount to be allocated to the line item. The currency associated with the specified funding instrument and campaign will be used. For USD, $37.50 is encoded as 37.50*1e6, or 37,500,000.\" />");
				txt.Append ("      <attr name=\"StartTime\"                                  xs:type=\"datetime\"     other:outputname=\"start_time\"                        desc=\"The UTC time that the line item will begin serving. Must be more recent than the current time. \" />");
				// This literal ends just after the EndTime name. The next literal begins with
				// whitespace and then supplies the type and outputname of the same element.
				txt.Append ("      <attr name=\"EndTime\"   ");
				txt.Append ("                                 xs:type=\"datetime\"     other:outputname=\"end_time\"                          desc=\"The UTC time that the line item will stop serving. If specified, must be more recent than the StartTime of the line item. \" />");
				txt.Append ("      <attr name=\"PrimaryWebEventTag\"                         xs:type=\"string\"       other:outputname=\"primary_web_event_tag\"             desc=\"The identifier of the primary Web event tag. Allows more accurate tracking of engagements for the campaign pertaining to this line item. \" />");
				txt.Append ("      <attr name=\"Optimization\"                               xs:type=\"string\"                                                            desc=\"The optimization setting to use on this ad group (line item). \" />");
				// BidUnit and ChargeBy pair with bid_unit and charge_by.
				txt.Append ("      <attr name=\"BidUnit\"                                    xs:type=\"string\"       other:outputname=\"bid_unit\"                          desc=\"This field is returned for line items using the APP_INSTALLS objective. Defaults to bid unit based on objective. \" />");
				txt.Append ("      <attr name=\"ChargeBy\"                                   xs:type=\"string\"       other:outputname=\"charge_by\"                         desc=\"This field is returned for line items using the APP_INSTALLS objective. Defaults to charging by bid unit except for line items with bid unit APP_INSTALLS, where it defaults to charging by app clicks. \" />");
				// AdvertiserDomain and Categories pair with advertiser_domain and categories.
				txt.Append ("      <attr name=\"AdvertiserDomain\"                           xs:type=\"string\"       other:outputname=\"advertiser_domain\"                 desc=\"The website domain for this advertiser, without protocol specification. This field is available for line items using the Twitter Audience Platform (TAP).\" />");
				txt.Append ("      <attr name=\"Categories\"                                 xs:type=\"string\"       other:outputname=\"categories\"                        desc=\"The relevant IAB categories for this advertiser. This setting is available for line items using the Twitter Audience Platform (TAP). \" />");
				// The split falls inside the column name: Ta here and rgetCPALocalMicro next join
				// to TargetCPALocalMicro. The example in its description works as 5.50 × 1,000,000
				// = 5,500,000.
				txt.Append ("      <attr name=\"Ta");
				txt.Append ("rgetCPALocalMicro\"                        xs:type=\"integer\"      other:outputname=\"target_cpa_local_micro\"            desc=\"An integer representing the target CPA amount to be allocated to the line item. The currency associated with the specified funding instrument and campaign will be used. For USD, $5.50 is encoded as 5.50*1e6, or 5,500,000. \" />");
				// CreatedAt and UpdatedAt close the column list, as in AdCampaigns.
				txt.Append ("      <attr name=\"CreatedAt\"                                  xs:type=\"datetime\"     other:outputname=\"created_at\"                        desc=\"The time when the campaign was created.\" />");
				txt.Append ("      <attr name=\"UpdatedAt\"                                  xs:type=\"datetime\"     other:outputname=\"updated_at\"                        desc=\"The time of the last change of the properties of this campaign.\" />");
				// The IncludeDeleted input with a default of false.
				txt.Append ("          <input name=\"IncludeDeleted\"            desc=\"Boolean used for including or not the deleted accounts.\" default=\"false\"/>");
				txt.Append ("       ");
				txt.Append ("  </mirorel:info>");
				// EntityType is line_items.
				txt.Append ("    <mirorel:set attr=\"EntityType\"              value=\"line_items\" />");
				txt.Append ("  <mirorel:set attr=\"operationname\"           value=\"twitterAdGetEntity\"/>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				// Closes the GET block and the root in one fragment, as AdCampaigns does.
				txt.Append ("  </mirorel:script></mirorel:script>");
				// Registered as ADLINEITEMS.RSD.
				providerScripts.Add ("ADLINEITEMS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdPromotedTweets
				txt = new System.Text.StringBuilder ();
				// AdPromotedTweets lists promotions through the shared entity operation with
				// EntityType set to promoted_tweets.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdPromotedTweets\" description=\"Retrieve all of the advertising-enabled Tweets the authenticating user has access to.\">");
				// Id is the key, preceded by a tab escape.
				txt.Append ("\t    <attr name=\"Id\"                    xs:type=\"string\"      key=\"true\"                                                     desc=\"The identifier corresponding to the specific promotion.\" />");
				// TweetId references Tweets.ID, a script registered later in this constructor. The
				// references value is plain text, so registration order does not matter.
				txt.Append ("    <attr name=\"TweetId\"               xs:type=\"string\"      other:outputname=\"tweet_id\"        references=\"Tweets.ID\"      desc=\"The Id of the status update or tweet that is promoted.\" />");
				// LineItemId references AdLineItems.Id and pairs with line_item_id.
				txt.Append ("    <attr name=\"LineItemId\"            xs:type=\"string\"      other:outputname=\"line_item_id\"    references=\"AdLineItems.Id\" desc=\"The Id of the line item this tweet is part of.\" />");
				// AccountId references AdAccounts.Id.
				txt.Append ("    <attr name=\"AccountId\"             xs:type=\"string\"      references=\"AdAccounts.Id\"                                     desc=\"The Id of the advertising account to work with.\" />");
				txt.Append ("    <attr name=\"CreatedAt\"             xs:type=\"datetime\"    other:outputname=\"Created_At\"                                  desc=\"The time when the tweet was promoted.\" />");
				txt.Append ("    <attr name=\"UpdatedAt\"             xs:type=\"datetime\"    other:outputname=\"Updated_At\"                                  desc=\"The time when the tweet was updated.\" />");
				// Deleted is the one boolean column in this script.
				txt.Append ("     <attr name=\"Deleted\"               xs:type=\"boolean\"                                                                    desc=\"A boolean indicating if this item is deleted.\" />");
				txt.Append ("    <attr name=\"EntityStatus\"          xs:type=\"string\"      other:outputname=\"Entity_status\"                               desc=\"The status for this entity: ACTIVE, DRAFT, and PAUSED.\" />");
				// ApprovalStatus pairs with Approval_Status, as in AdAccounts.
				txt.Append ("    <attr name=\"ApprovalStatus\"        xs:type=\"string\"      other:outputname=\"Approval_Status\"                             desc=\"Indicates if this promotion is approved. \" />");
				// The input's description is split across this literal and the next, and the
				// joined text reads continuously.
				txt.Append ("    <input name=\"IncludeDeleted\"            desc=\"Boolean used for including or not the deleted ");
				txt.Append ("accounts.\" default=\"false\"/>");
				txt.Append ("       ");
				txt.Append ("  </mirorel:info>");
				// EntityType is promoted_tweets.
				txt.Append ("    <mirorel:set attr=\"EntityType\"              value=\"promoted_tweets\" />");
				// The shared twitterAdGetEntity operation name.
				txt.Append ("  <mirorel:set attr=\"operationname\"           value=\"twitterAdGetEntity\"/>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as ADPROMOTEDTWEETS.RSD.
				providerScripts.Add ("ADPROMOTEDTWEETS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// AdStats
				txt = new System.Text.StringBuilder ();
				// AdStats is the longest table script. It declares filter columns first, then a
				// long run of metric columns, and calls twitterAdGetDimensionStats.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"AdStats\" description=\"Query information about all available metrics for a certain entity.\">");
				// AccountId references AdAccounts.Id. The tab escapes and wide padding in these
				// fragments are whitespace between attributes.
				txt.Append ("\t  <attr name=\"AccountId\"                            xs:type=\"string\"       references=\"AdAccounts.Id\"                                                                                          desc=\"The Id of the advertising account to work with.\" />");
				// Entity names which kind of entity to query. It is a string column with no
				// outputname.
				txt.Append ("  <attr name=\"Entity\"                 \t\t          xs:type=\"string\"                                                                                                                           desc=\"The entity to query.\"  />");
				// EntityId pairs with the outputname id.
				txt.Append ("\t<attr name=\"EntityId\"                             xs:type=\"string\"       other:outputname=\"id\"                                                                                               desc=\"The Id of the entity to query.\"                                                                                      />");
				// StartTime and EndTime are typed date, not datetime as elsewhere. Their
				// descriptions ask for whole hours.
				txt.Append ("  <attr name=\"StartTime\"                            xs:type=\"date\"                                                                                                                             desc=\"Scopes the retrieved data to data collected in the window of time between StartTime and EndTime. Must be expressed in whole hours.\"/>");
				txt.Append ("  <attr name=\"EndTime\"                              xs:type=\"date\"                                                                                                                             desc=\"Scopes the retrieved data to data collected in the window of time between StartTime and EndTime. Must be expressed in whole hours.\"/>");
				// This literal ends with the slash of the self-closing tag, and the next literal
				// begins with the closing angle bracket. Together they form "/>". Placement lists
				// ALL_ON_TWITTER and PUBLISHER_NETWORK as values, with ALL_ON_TWITTER as its
				// default.
				txt.Append ("\t<attr name=\"Placement\"              \t\t          xs:type=\"string\"                                                                                                                           desc=\"The placement. Possible values: ALL_ON_TWITTER, PUBLISHER_NETWORK.\" other:default=\"ALL_ON_TWITTER\" values=\"ALL_ON_TWITTER,PUBLISHER_NETWORK\"/");
				// Granularity allows TOTAL, DAY and HOUR, with DAY as its default. With HOUR, its
				// description promises one data point per hour between StartTime and EndTime.
				txt.Append (">\t<attr name=\"Granularity\"              \t          xs:type=\"string\"                                                                                                                           desc=\"Determines how granular the data points will be returned within the time range specified by StartTime and EndTime. For instance, when set to HOUR, you will be presented with a datapoint for each hour between StartTime and EndTime. \" other:default=\"DAY\" values=\"TOTAL,DAY,HOUR\"/>");
				// From here the columns carry other:metric="true" and outputname values starting
				// with id_data_metrics_, which separates the metrics from the filter columns
				// above.
				txt.Append ("  <attr name=\"Engagements\"                          xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_engagements\"                                                desc=\"Total number of engagements.\"                                                 />");
				txt.Append ("  <attr name=\"Impressions\"                          xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_impressions\"                                                desc=\"Total number of impressions.\"                                                  />");
				txt.Append ("  <attr name=\"Retweets\"                             xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_retweets\"                                                   desc=\"Total number of retweets.\"                                                     />");
				txt.Append ("\t<attr name=\"Replies\"                              xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_replies\"                                                    desc=\"Total number of replies.\"                                                      />");
				txt.Append ("\t<attr name=\"Likes\"                                xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_likes\"                                                      desc=\"Total number of likes.\"                                                        />");
				// The Follows element is split after its type, and the next literal continues with
				// the metric flag and outputname.
				txt.Append ("  <attr name=\"Follows\"                              xs:type=\"integer\"      ");
				txt.Append ("other:metric=\"true\"   other:outputname=\"id_data_metrics_follows\"                                                    desc=\"Total number of follows.\"                                                      />");
				txt.Append ("  <attr name=\"CardEngagements\"                      xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_card_engagements\"                                           desc=\"Total number of card engagements.\"                                             />");
				txt.Append ("  <attr name=\"Clicks\"                               xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_clicks\"                                                     desc=\"Total number of clicks.\"                                                       />");
				// AppClicks and UrlClicks pair with id_data_metrics_app_clicks and
				// id_data_metrics_url_clicks.
				txt.Append ("  <attr name=\"AppClicks\"                            xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_app_clicks\"                                                 desc=\"Number of app install or app open attempts.\"                                   />");
				txt.Append ("  <attr name=\"UrlClicks\"                            xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_url_clicks\"                                                 desc=\"Number of clicks on linked URLs.\"                                             />");
				txt.Append ("  <attr name=\"QualifiedImpressions\"                 xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_qualified_impressions\"                                      desc=\"Total number of qualified impressions.\"                                        />");
				// BilledEngagements is typed integer, like most of the metrics.
				txt.Append ("  <attr name=\"BilledEngagements\"                    xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_billed_engagements\"                                         desc=\"Total number of billed engagements.\"                                                                                    />");
				// The column name is split: BilledCh here and arge next join to BilledCharge. This
				// column is typed long and pairs with id_data_metrics_billed_charge_local_micro.
				txt.Append ("  <attr name=\"BilledCh");
				txt.Append ("arge\"                         xs:type=\"long\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_billed_charge_local_micro\"                                  desc=\"Total spent in micros.\"                                                                                                 />");
				txt.Append ("             ");
				// The video metrics start here. Each pairs with an outputname built as
				// id_data_metrics_video_ plus a suffix.
				txt.Append ("<attr name=\"VideoTotalViews\"                      xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_total_views\"                                          desc=\"Total number of video views.\"                                                                                                    />");
				// VideoViews25, 50, 75 and 100 follow one pattern, differing in the number in the
				// name and the outputname suffix.
				txt.Append ("  <attr name=\"VideoViews25\"                         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_views_25\"                                             desc=\"Total number of views where at least 25% of the video was viewed.\"                                                              />");
				txt.Append ("             ");
				txt.Append ("<attr name=\"VideoViews50\"                         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_views_50\"                                             desc=\"Total number of views where at least 50% of the video was viewed.\"                                                              />");
				txt.Append ("             ");
				txt.Append ("<attr name=\"VideoViews75\"                         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_views_75\"                                             desc=\"Total number of views where at least 75% of the video was viewed.\"                                                              />");
				txt.Append ("             ");
				// The VideoViews100 element is split inside the padding before its closing slash,
				// and the next literal closes the tag.
				txt.Append ("<attr name=\"VideoViews100\"                        xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_views_100\"                                            desc=\"Total number of views where 100% of the video was viewed.\"                                       ");
				txt.Append ("                      />");
				txt.Append ("            ");
				// VideoCTAClicks pairs with id_data_metrics_video_cta_clicks.
				txt.Append ("<attr name=\"VideoCTAClicks\"                       xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_cta_clicks\"                                           desc=\"Total clicks on the call to action.\"                                                                                             />");
				txt.Append ("           ");
				txt.Append ("<attr name=\"VideoContentStarts\"                   xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_content_starts\"                                       desc=\"Total number of video playback starts.\"                                                                                          />");
				txt.Append ("       ");
				// VideoMrcViews pairs with id_data_metrics_video_mrc_views.
				txt.Append ("<attr name=\"VideoMrcViews\"                        xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_mrc_views\"                                            desc=\"Total number of views according to Media Rating Council guidelines.\"                                                             />");
				txt.Append ("            ");
				// The long trailing whitespace in this literal sits between elements and changes
				// nothing.
				txt.Append ("<attr name=\"Video3s100pctViews\"                   xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_video_3s100pct_views\"                                       desc=\"Total number of views where at least 3 seconds were played while 100% in view.\"                       />                                                                                                                                                                                                      ");
				// MediaViews and MediaEngagements pair with id_data_metrics_media_views and
				// id_data_metrics_media_engagements.
				txt.Append ("<attr name=\"MediaViews\"                           xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_media_views\"                                                desc=\"Total number of views (autoplay and click) of media across videos, vines, GIFs, and images.\"                        />");
				txt.Append ("              ");
				// The attribute name is split: other here and :metric next join to other:metric.
				txt.Append ("<attr name=\"MediaEngagements\"                     xs:type=\"integer\"      other");
				txt.Append (":metric=\"true\"   other:outputname=\"id_data_metrics_media_engagements\"                                          desc=\"Total number of clicks of media across videos, vines, GIFs, and images.\"                                            />  ");
				txt.Append ("                                                                                                               ");
				txt.Append ("           ");
				// The conversion metrics start here, with outputname values starting
				// id_data_metrics_conversion_.
				txt.Append ("<attr name=\"Purchases\"                            xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_conversion_purchases\"                                       desc=\"Number of conversions of type PURCHASE and the corresponding sale amount and order quantity.\"                                    />       ");
				txt.Append ("<attr name=\"SignUps\"                              xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_conversion_sign_ups\"                                        desc=\"Number of conversions of type SIGN_UP and the corresponding sale amount and order quantity.\"                                    />        ");
				txt.Append ("<attr name=\"SiteVisits\"                           xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_conversion_site_visits\"                                     desc=\"Number of conversions of type SITE_VISIT and the corresponding sale amount and order quantity.\"                                  />     ");
				txt.Append ("<attr name=\"Downloads\"                            xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_conversion_downloads\"                                       desc=\"Number of conversions of type DOWNLOAD and the corresponding sale amount and order quantity.\"                                    />       ");
				// The ConversionCustom element is split before its desc attribute, which the next
				// literal supplies.
				txt.Append ("<attr name=\"ConversionCustom\"                     xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_conversion_custom\"                                  ");
				txt.Append ("        desc=\"Number of conversions of type CUSTOM and the corresponding sale amount and order quantity.\"                                      />            ");
				txt.Append ("                                    ");
				txt.Append ("                                                                ");
				// The mobile conversion metrics start here, with outputname values starting
				// id_data_metrics_mobile_conversion_.
				txt.Append ("<attr name=\"MobileConversionSpentCredits\"         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_spent_credits\"                            desc=\"Breakdown of mobile conversions of type SPENT_CREDIT by post view, post engagement, whether assisted, order quantity, and sale amount.\"                       />      ");
				txt.Append ("<attr name=\"MobileConversionInstalls\"             xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_installs\"                                 desc=\"Breakdown of mobile conversions of type INSTALL by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				txt.Append ("<attr name=\"MobileConversionContentViews\"         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_content_views\"                            desc=\"Breakdown of mobile conversions of type CONTENT_VIEW by post view, post engagement, whether assisted, order quantity, and sale amount.\"                       />      ");
				txt.Append ("<attr name=\"MobileConversionAddToWishlists\"       xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_add_to_wishlists\"                         desc=\"Breakdown of mobile conversions of type ADD_TO_WISHLIST by post view, post engagement, whether assisted, order quantity, and sale amount.\"                    />      ");
				// The split falls inside the outputname value: checkouts_init here and iated next
				// join to checkouts_initiated.
				txt.Append ("<attr name=\"MobileConversionCheckoutsInitiated\"   xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_checkouts_init");
				txt.Append ("iated\"                      desc=\"Breakdown of mobile conversions of type CHECKOUT_INITIATED by post view, post engagement, whether assisted, order quantity, and sale amount.\"                 />      ");
				txt.Append ("<attr name=\"MobileConversionReservations\"         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_reservations\"                             desc=\"Breakdown of mobile conversions of type RESERVATION by post view, post engagement, whether assisted, order quantity, and sale amount.\"                        />      ");
				txt.Append ("<attr name=\"MobileConversionTutorialsCompleted\"   xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_tutorials_completed\"                      desc=\"Breakdown of mobile conversions of type TUTORIAL_COMPLETED by post view, post engagement, whether assisted, order quantity, and sale amount.\"                 />      ");
				txt.Append ("<attr name=\"MobileConversionAchievementsUnlocked\" xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_achievements_unlocked\"                    desc=\"Breakdown of mobile conversions of type ACHIEVEMENT_UNLOCKED by post view, post engagement, whether assisted, order quantity, and sale amount.\"              />      ");
				txt.Append ("<attr name=\"MobileConversionSearches\"             xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_searches\"                                 desc=\"Breakdown of mobile conversions of type SEARCH by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				// The description is split mid-word across this literal and the next.
				txt.Append ("<attr name=\"MobileConversionAddToCarts\"           xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_add_to_carts\"                             desc=\"Breakdown of mobile conversions of type ADD_TO_CART by post view, post engagement, whether assisted, order quan");
				txt.Append ("tity, and sale amount.\"                      />      ");
				txt.Append ("<attr name=\"MobileConversionPaymentInfoAdditions\" xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_payment_info_additions\"                   desc=\"Breakdown of mobile conversions of type PAYMENT_INFO_ADDITION by post view, post engagement, whether assisted, order quantity, and sale amount.\"            />      ");
				txt.Append ("<attr name=\"MobileConversionReEngages\"            xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_re_engages\"                               desc=\"Breakdown of mobile conversions of type RE_ENGAGE by post view, post engagement, whether assisted, order quantity, and sale amount.\"                        />      ");
				txt.Append ("<attr name=\"MobileConversionShares\"               xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_shares\"                                   desc=\"Breakdown of mobile conversions of type SHARE by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				txt.Append ("<attr name=\"MobileConversionRates\"                xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_rates\"                                    desc=\"Breakdown of mobile conversions of type RATE by post view, post engagement, whether assisted, order quantity, and sale amount.\"                              />      ");
				txt.Append ("<attr name=\"MobileConversionLogins\"               xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_logins\"                                   desc=\"Breakdown of mobile conversions of type LOGIN by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				// The MobileConversionUpdates element is split before the outputname attribute,
				// which the next literal supplies with a leading space.
				txt.Append ("<attr name=\"MobileConversionUpdates\"              xs:type=\"integer\"      other:metric=\"true\"  ");
				txt.Append (" other:outputname=\"id_data_metrics_mobile_conversion_updates\"                                  desc=\"Breakdown of mobile conversions of type UPDATE by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				txt.Append ("<attr name=\"MobileConversionLevelsAchieved\"       xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_levels_achieved\"                          desc=\"Breakdown of mobile conversions of type LEVEL_ACHIEVED by post view, post engagement, whether assisted, order quantity, and sale amount.\"                    />      ");
				txt.Append ("<attr name=\"MobileConversionInvites\"              xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_invites\"                                  desc=\"Breakdown of mobile conversions of type INVITE by post view, post engagement, whether assisted, order quantity, and sale amount.\"                            />      ");
				// MobileConversionKeyPageViews ends the mobile conversion run. Its description
				// lists fewer breakdowns than its siblings.
				txt.Append ("<attr name=\"MobileConversionKeyPageViews\"         xs:type=\"integer\"      other:metric=\"true\"   other:outputname=\"id_data_metrics_mobile_conversion_key_page_views\"                           desc=\"Breakdown of mobile conversions of type KEY_PAGE_VIEW by post view and post engagement.\"                                                            />");
				txt.Append ("      ");
				// The lifetime value metrics start here, with outputname values containing
				// mobile_conversion_lifetime_value_.
				txt.Append ("<attr name=\"LifetimeValuePurchases\"               xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_purchases\"                 desc=\"Breakdown of mobile conversions of type PURCHASE.\"                   />      ");
				txt.Append ("<attr name=\"LifetimeValueSignUps\"                 xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_sign_ups\"                  desc=\"Breakdown of mobile conversions of type SIGN_UP.\"                    />      ");
				// The split falls inside the type value: int here and eger next join to integer.
				txt.Append ("<attr name=\"LifetimeValueUpdates\"                 xs:type=\"int");
				txt.Append ("eger\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_updates\"                   desc=\"Breakdown of mobile conversions of type UPDATE.\"                     />      ");
				txt.Append ("<attr name=\"LifetimeValueTutorialsCompleted\"      xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_tutorials_completed\"       desc=\"Breakdown of mobile conversions of type TUTORIAL_COMPLETED.\"         />      ");
				txt.Append ("<attr name=\"LifetimeValueReservations\"            xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_reservations\"              desc=\"Breakdown of mobile conversions of type RESERVATION.\"                />      ");
				txt.Append ("<attr name=\"LifetimeValueAddToCarts\"              xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_add_to_carts\"              desc=\"Breakdown of mobile conversions of type ADD_TO_CART.\"                />      ");
				txt.Append ("<attr name=\"LifetimeValueAddToWishlists\"          xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_add_to_wishlists\"          desc=\"Breakdown of mobile conversions of type ADD_TO_WISHLIST.\"            />      ");
				txt.Append ("<attr name=\"LifetimeValueCheckoutsInitiated\"      xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_checkouts_initiated\"       desc=\"Breakdown of mobile conversions of type CHECKOUT_INITIATED.\"         />      ");
				txt.Append ("<attr name=\"LifetimeValueLevelsAchieved\"          xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_levels_achieved\"           desc=\"Breakdown of mobile conversions of type LEVEL_ACHIEVED.\"             />      ");
				// The split falls inside the metric flag's value: the opening quote ends this
				// literal, and the next begins with true and the closing quote.
				txt.Append ("<attr name=\"LifetimeValueAchievementsUnlocked\"    xs:type=\"integer\"     other:metric=\"");
				txt.Append ("true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_achievements_unlocked\"     desc=\"Breakdown of mobile conversions of type ACHIEVEMENT_UNLOCKED.\"       />      ");
				txt.Append ("<attr name=\"LifetimeValueShares\"                  xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_shares\"                    desc=\"Breakdown of mobile conversions of type SHARE.\"                      />      ");
				txt.Append ("<attr name=\"LifetimeValueInvites\"                 xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_invites\"                   desc=\"Breakdown of mobile conversions of type INVITE.\"                     />      ");
				txt.Append ("<attr name=\"LifetimeValuePaymentInfoAdditions\"    xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_payment_info_additions\"    desc=\"Breakdown of mobile conversions of type PAYMENT_INFO_ADDITION.\"      />      ");
				txt.Append ("<attr name=\"LifetimeValueSpentCredits\"            xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_spent_credits\"             desc=\"Breakdown of mobile conversions of type SPENT_CREDIT.\"               />      ");
				// LifetimeValueRates is the last metric before the info block closes.
				txt.Append ("<attr name=\"LifetimeValueRates\"                   xs:type=\"integer\"     other:metric=\"true\"    other:outputname=\"id_data_metrics_mobile_conversion_lifetime_value_rates\"                     desc=\"Breakdown of mobile conversions of type RATE.\"                       />          ");
				txt.Append ("     ");
				// Closes the info block. The trailing spaces are whitespace before the GET block.
				txt.Append ("  </mirorel:info>        ");
				txt.Append ("<mirorel:script method=\"GET\">");
				// twitterAdGetDimensionStats is set inside the GET block.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterAdGetDimensionStats\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as ADSTATS.RSD.
				providerScripts.Add ("ADSTATS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// DirectMessages
				txt = new System.Text.StringBuilder ();
				// DirectMessages declares GET, MERGE, POST and DELETE blocks. GET, POST and DELETE
				// each set a different operation name; MERGE throws instead.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"DirectMessages\" description=\"Send direct messages and query messages sent and received by the authenticated user.\">");
				// ID is the key with a columnsize of 100 and an empty references value, a form
				// many columns in this script share.
				txt.Append ("    <attr name=\"ID\"                                  xs:type=\"string\"       readonly=\"true\"      key=\"true\"           references=\"\"                    columnsize=\"100\" desc=\"The Id of the direct message.\" />");
				// Created_At reads from /created_timestamp through other:relativexpath rather than
				// an outputname.
				txt.Append ("     <attr name=\"Created_At\"                          xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/created_timestamp\"                     desc=\"When the direct message was made.\"/>");
				// Text reads from the nested path /message_create/message_data/text.
				txt.Append ("     <attr name=\"Text\"                                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/message_create/message_data/text\"      desc=\"The text of the direct message.\"/>");
				// Sender_Id references Users.ID and reads from /message_create/sender_id.
				txt.Append ("     <attr name=\"Sender_Id\"                           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"            other:relativexpath=\"/message_create/sender_id\"              desc=\"The Id for the sender of the message.\"/>");
				txt.Append ("     <attr name=\"Source_App_Id\"                       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/message_create/source_app_id\"          desc=\"The name for the sender of the message.\"/>");
				// Recipient_ID references Users.ID and reads from
				// /message_create/target/recipient_id.
				txt.Append ("     <attr name=\"Recipient_ID\"                        xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"            other:relativexpath=\"/message_create/target/recipient_id\"    desc=\"The Id for the recipient of the message.\"/>");
				// The split falls inside the relativexpath value: /mes here and sage_create next
				// join to /message_create/message_data/entities/user_mentions.
				txt.Append ("    <attr name=\"User_Mentions\"                       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/mes");
				txt.Append ("sage_create/message_data/entities/user_mentions\"   desc=\"Mentions of other users in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				// URLs and Hashtags are aggregates with a columnsize of 5000, read from the
				// entities branch of message_data.
				txt.Append ("     <attr name=\"URLs\"                                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/message_create/message_data/entities/urls\"            desc=\"URLs in the tweet, returned as an XML aggregate.\"                      columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"Hashtags\"                            xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/message_create/message_data/entities/hashtags\"        desc=\"Hashtags in the tweet, returned as an XML aggregate.\"                  columnsize=\"5000\"/>");
				// The three attachment columns read from
				// /message_create/message_data/attachment/media and differ in their last path
				// segment: id_str, expanded_url and type.
				txt.Append ("     <attr name=\"Attachment_Id\"                       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/message_create/message_data/attachment/media/id_str\"                               desc=\"Identifier of the media attached to the message.\"                                        columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"Attachment_Url\"                      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/message_create/message_data/attachment/media/expanded_url\"                         desc=\"Url of the media attached to the message.\"                                        columnsize=\"5000\"/>");
				// Attachment_Type is split before its columnsize attribute, which the next literal
				// supplies.
				txt.Append ("     <attr name=\"Attachment_Type\"                     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    other:relativexpath=\"/message_create/message_data/attachment/media/type\"                                 desc=\"Type of media attached to the message.\"                       ");
				txt.Append ("                 columnsize=\"5000\"/>");
				// NextPageToken is a readonly string column. The same column appears in most of
				// the list scripts.
				txt.Append ("     <attr name=\"NextPageToken\"                       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("        ");
				// Min_ID and Max_ID are declared as inputs. Their descriptions ask for a valid
				// number, not necessarily an existing message Id.
				txt.Append ("<input name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only direct messages that are equal to or newer than the creation date of the specified Id will be returned. The Min_Id column must be a valid number but does not need to be a valid direct message Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only direct messages that are equal to or older than the creation date of the specified Id will be returned. The Max_Id column must be a valid number but does not need to be a valid direct message Id.\"/>");
				// MediaId and MediaFilePath use a description attribute, while the inputs above
				// use desc. Both names appear across these scripts.
				txt.Append ("    <input name=\"MediaId\" description=\"The media Ids to associate with the tweet.\"/>");
				txt.Append ("    <input name=\"MediaFilePath\" description=\"The media file path to associate with the tweet.\"/>");
				txt.Append ("        ");
				// Include_Entities has a default of false and allows the values true and false.
				txt.Append ("<input name=\"Include_Entities\" description=\"Boolean indicating whether or not to include entities such as URLs, hashtags, and user mentions in the response.\" default=\"false\" values=\"true,false\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// An XML comment inside the script text. It travels with the string wherever the
				// script is read.
				txt.Append ("    <!-- 50 is the maximum number of results returned per page. -->");
				// _input.limit is set to 50 before the operation name. The comment above calls 50
				// the per-page maximum.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"50\"/>");
				// twitterDirectMessageList handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterDirectMessageList\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// The MERGE block contains only a throw with code 300, so a MERGE on this script
				// reaches no call.
				txt.Append ("    <mirorel:script method=\"MERGE\">");
				// The throw's description is split across this literal and the next, and the
				// joined text reads as one sentence.
				txt.Append ("    <mirorel:throw code=300 desc=\"Direct messages");
				txt.Append (" that have been sent may not be updated.\"/>");
				txt.Append ("  </mirorel:script>");
				// The POST block sets twitterDirectMessageSend and then calls the same operation
				// with the out item.
				txt.Append ("    <mirorel:script method=\"POST\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterDirectMessageSend\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// The DELETE block sets twitterDirectMessageDestroy.
				txt.Append ("    <mirorel:script method=\"DELETE\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterDirectMessageDestroy\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// Closes the root after the four method blocks.
				txt.Append ("  </mirorel:script>");
				// Registered as DIRECTMESSAGES.RSD.
				providerScripts.Add ("DIRECTMESSAGES.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Favorites
				txt = new System.Text.StringBuilder ();
				// Favorites declares GET, MERGE, POST and DELETE blocks, in the same order as
				// DirectMessages.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Favorites\" description=\"Create, delete, and query a list of favorite tweets of the authenticated user and allow the user to favorite new tweets or remove existing favorites.\">");
				// ID is the key, is not readonly, and pairs with id_str. Its description says to
				// set it when inserting.
				txt.Append ("    <attr name=\"ID\"                                xs:type=\"string\"       readonly=\"false\"     key=\"true\"           other:outputname=\"id_str\"                    references=\"\"                    columnsize=\"30\" desc=\"The Id of the status update or tweet. Set this value when inserting to retweet an existing tweet.\" />");
				// IDLong is typed long and pairs with id.
				txt.Append ("     <attr name=\"IDLong\"                            xs:type=\"long\"         readonly=\"false\"     required=\"false\"     other:outputname=\"id\"                        references=\"\"                    desc=\"The long type Id of the status update or tweet.\" />");
				// Several columns here carry an empty other:outputname value, for example
				// Created_At, Source and Favorited.
				txt.Append ("     <attr name=\"Created_At\"                        xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    desc=\"When the tweet was made.\"/>");
				// Text pairs with full_text and is not readonly.
				txt.Append ("     <attr name=\"Text\"                              xs:type=\"string\"       readonly=\"false\"     required=\"false\"     other:outputname=\"full_text\"                 references=\"\"                    desc=\"The text of the tweet.\"/>");
				txt.Append ("     <attr name=\"Source\"                            xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    desc=\"Source of the tweet.\"/>");
				txt.Append ("     <attr name=\"Favorited\"                         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    desc=\"Boolean indicating if this tweet has been favorited.\"/>");
				// Retweet_Count is split before its references attribute, which the next literal
				// supplies after padding.
				txt.Append ("     <attr name=\"Retweet_Count\"                     xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     other:outputname=\"\"    ");
				txt.Append ("                      references=\"\"                    desc=\"The number of times the tweet has been retweeted.\"/>");
				// The From_User columns pair with user_ prefixed outputname values. From_User_Id
				// references Users.ID.
				txt.Append ("     <attr name=\"From_User_Id\"                      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_id\"                   references=\"Users.ID\"            desc=\"Id of the user who made the tweet.\"/>");
				// From_User references Users.Screen_Name and pairs with user_screen_name.
				txt.Append ("     <attr name=\"From_User\"                         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_screen_name\"          references=\"Users.Screen_Name\"   desc=\"Screen name of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"From_User_Name\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_name\"                 references=\"Users.Name\"          desc=\"Name of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"From_User_Lang\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_lang\"                 references=\"\"                    desc=\"Language code the from user is using.\"/>");
				txt.Append ("    <attr name=\"From_User_Profile_URL\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_url\"                  references=\"\"                    desc=\"URL to the user who made the tweet.\"/>");
				txt.Append ("    <attr name=\"From_User_Profile_Image_URL\"       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_profile_image_url\"    references=\"\"                    desc=\"URL to the profile image for the from user.\"/>");
				txt.Append ("    <attr name=\"From_User_Location\"                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"user_location\"             references=\"\"                    desc=\"The location of the user.\"/>");
				// The attribute name is split: requir here and ed next join to required.
				txt.Append ("    <attr name=\"To_User_Id\"                        xs:type=\"string\"       readonly=\"true\"      requir");
				txt.Append ("ed=\"false\"     other:outputname=\"\"                          references=\"Users.ID\"            desc=\"Id of the user whom the tweet was sent to.\"/>");
				// To_User_Screen_Name references Users.Screen_Name with an empty outputname.
				txt.Append ("     <attr name=\"To_User_Screen_Name\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"Users.Screen_Name\"   desc=\"Screen name of the user whom the tweet was sent to.\"/>");
				// User_Mentions, URLs and Hashtags are aggregates read from the /entities paths,
				// each with a columnsize of 5000.
				txt.Append ("     <attr name=\"User_Mentions\"                     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/entities/user_mentions\"   desc=\"Mentions of other users in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"URLs\"                              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/entities/urls\"            desc=\"URLs in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"Hashtags\"                          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    other:isaggregate=\"true\"     other:relativexpath=\"/entities/hashtags\"        desc=\"Hashtags in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"NextPageToken\"                     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"\"                          references=\"\"                    desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				// The input element is split after its opening, and the next literal begins with
				// the name attribute of Min_ID.
				txt.Append ("     <input ");
				txt.Append ("name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or newer than the creation date of the specified Id will be returned. The Min_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or older than the creation date of the specified Id will be returned. The Max_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("        ");
				txt.Append ("<input name=\"Include_Entities\" description=\"Boolean indicating whether or not to include entities such as URLs, hashtags, and user mentions in the response.\" default=\"false\" values=\"true,false\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment calls 200 the per-page maximum, matching the limit set on the
				// next line.
				txt.Append ("    <!-- 200 is the maximum number of results returned per page. -->");
				// _input.limit is 200.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"200\"/>");
				// twitterFavoritesGet handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterFavoritesGet\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// MERGE throws code 300 with its own message and makes no call.
				txt.Append ("    <mirorel:script method=\"MERGE\">");
				txt.Append ("    <mirorel:throw code=300 desc=\"Updates cannot be performed on tweets.\"/>");
				txt.Append ("  </mirorel:script>");
				// POST sets twitterFavoritesCreate.
				txt.Append ("    <mirorel:script method=\"POST\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterFavoritesCreate\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// DELETE sets twitterFavoritesDestroy.
				txt.Append ("    <mirorel:script method=\"DELETE\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterFavoritesDestroy\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as FAVORITES.RSD.
				providerScripts.Add ("FAVORITES.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Followers
				txt = new System.Text.StringBuilder ();
				// Followers is a read-only list with one GET block calling twitterUserFollowers.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Followers\" description=\"Query a list of users following the current Twitter account.\">");
				// ID is the key with a columnsize of 30.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           references=\"\"                    columnsize=\"30\" desc=\"The Id of the user.\" />");
				txt.Append ("     <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"          desc=\"The name of the user.\"/>");
				// User_Id and Screen_Name are marked required and carry other:appwizard.
				txt.Append ("     <attr name=\"User_Id\"               xs:type=\"string\"       readonly=\"true\"      required=\"true\"      references=\"Users.ID\"            desc=\"The Id of the user.\" other:appwizard=\"true\"/>");
				txt.Append ("     <attr name=\"Screen_Name\"           xs:type=\"string\"       readonly=\"true\"      required=\"true\"      references=\"Users.Screen_Name\"   desc=\"The screen name of the user.\" other:appwizard=\"true\"/>");
				// Followers_Of_User_Id and Followers_Of_Screen_Name carry other:reflectvalue.
				// Their descriptions say to use them in a WHERE clause to pick a user other than
				// the authenticated one.
				txt.Append ("     <attr name=\"Followers_Of_User_Id\"            xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.ID\"           other:reflectvalue=\"true\"     desc=\"Use this in the WHERE clause to retrieve the users a specific user is following other than the authenticated user.\"/>");
				txt.Append ("     <attr name=\"Followers_Of_Screen_Name\"        xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.Screen_Name\"  other:reflectvalue=\"true\"     desc=\"Use this in the WHERE clause to retrieve the users a specific user is following other than the authenticated user.\"/>");
				txt.Append ("     <attr name=\"Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The location of the user.\"/>");
				txt.Append ("     <attr name=\"Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The URL for the user's profile.\"/>");
				// The column name is split: Profile_Ima here and ge_URL next join to
				// Profile_Image_URL.
				txt.Append ("     <attr name=\"Profile_Ima");
				txt.Append ("ge_URL\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The URL for the image of the user.\"/>");
				// Protected is a boolean privacy flag.
				txt.Append ("     <attr name=\"Protected\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The privacy flag of the user. If true, then the user's account is private and only their approved followers can read their tweets or see extended information about them.\"/>");
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The ISO language code of the user.\"/>");
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"When the user account was created.\"/>");
				txt.Append ("     <attr name=\"Friends_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The number of people this user is following.\"/>");
				txt.Append ("     <attr name=\"Followers_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The number of followers the user has.\"/>");
				txt.Append ("     <attr name=\"Favourites_Count\"      xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The number of favorites the user has.\"/>");
				txt.Append ("     <attr name=\"Statuses_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The number of status updates or tweets the user has made.\"/>");
				txt.Append ("     <attr name=\"UTC_Offset\"            xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The Coordinated Universal Time offset for the user in seconds.\"/>");
				// Time_Zone is split before required, which the next literal supplies.
				txt.Append ("     <attr name=\"Time_Zone\"             xs:type=\"string\"       readonly=\"true\"      ");
				txt.Append ("required=\"false\"     references=\"\"                    desc=\"The time zone of the user.\"/>");
				txt.Append ("     <attr name=\"Notifications\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if the user has notifications enabled.\"/>");
				txt.Append ("     <attr name=\"Geo_Enabled\"           xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if the user has geo-enabled turned on in their profile.\"/>");
				txt.Append ("     <attr name=\"Verified\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if the user account has been verified.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if the user is following you.\"/>");
				txt.Append ("     <attr name=\"Contributors_Enabled\"  xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if contributors are enabled for the account. Typically used in multiuser accounts.\"/>");
				txt.Append ("     <attr name=\"Follow_Request_Sent\"   xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"If the user is a protected user, indicates if the authenticated user has sent a request to follow them.\"/>");
				// Listed_Count is an integer, and its description gives -1 as the unknown value.
				txt.Append ("     <attr name=\"Listed_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"The number of public lists a user is listed in. -1 if unknown.\"/>");
				// The trailing spaces after this element are whitespace before NextPageToken.
				txt.Append ("     <attr name=\"Is_Translator\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"Boolean indicating if the user contributes to translating Twitter in other languages.\"/>        ");
				// The attribute name is split: xs:ty here and pe next join to xs:type.
				txt.Append ("<attr name=\"NextPageToken\"         xs:ty");
				txt.Append ("pe=\"string\"       readonly=\"true\"      required=\"false\"     references=\"\"                    desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("         ");
				// LookUpUsers defaults to true. Its description says extra requests fetch user
				// details for the Ids returned.
				txt.Append ("<input name=\"LookUpUsers\" description=\"A boolean indicating if you would like to additionally look up details about the user Ids returned. Normally only Ids will be returned from Twitter, but additional requests can be made to Twitter to retrieve user details.\" default=true/>");
				// MaxUserLookup defaults to 100. Its description caps each lookup request at 100
				// Ids.
				txt.Append ("    <input name=\"MaxUserLookup\" description=\"The maximum number of users to perform a lookup on. Each user lookup is limited to a maximum of 100 Ids per request.\" default=100/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment speaks of the lookup cap of 100.
				txt.Append ("    <!-- 100 is the maximum number of users that can be used with a lookup operation per request -->");
				// _input.limit is set to 5000 for this script.
				txt.Append ("        <mirorel:set attr=\"_input.limit\" value=\"5000\"/>");
				// twitterUserFollowers handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterUserFollowers\"/>");
				txt.Append ("        ");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as FOLLOWERS.RSD.
				providerScripts.Add ("FOLLOWERS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Following
				txt = new System.Text.StringBuilder ();
				// Following declares GET, POST, MERGE and DELETE blocks, with POST placed before
				// MERGE.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Following\" description=\"Create, delete, and query a list of users that the current Twitter account is following, otherwise known as friends.\">");
				// ID is the key and is not readonly here, unlike in Followers.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"false\"     key=\"true\"              references=\"\"                   columnsize=\"30\" desc=\"The Id of the user.\" />");
				txt.Append ("     <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"Users.Name\"         desc=\"The name of the user.\"/>");
				// User_Id and Screen_Name are not readonly and are required.
				txt.Append ("     <attr name=\"User_Id\"               xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.ID\"           desc=\"The Id of the user.\" other:appwizard=\"true\"/>");
				txt.Append ("     <attr name=\"Screen_Name\"           xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.Screen_Name\"  desc=\"The screen name of the user.\" other:appwizard=\"true\"/>");
				// Following_User_Id and Following_Screen_Name carry other:reflectvalue, the same
				// pattern Followers uses with its own column names.
				txt.Append ("     <attr name=\"Following_User_Id\"            xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.ID\"           other:reflectvalue=\"true\"     desc=\"Use this in the WHERE clause to retrieve the users a specific user is following other than the authenticated user.\"/>");
				txt.Append ("     <attr name=\"Following_Screen_Name\"         xs:type=\"string\"       readonly=\"false\"     required=\"true\"         references=\"Users.Screen_Name\"  other:reflectvalue=\"true\"     desc=\"Use this in the WHERE clause to retrieve the users a specific user is following other than the authenticated user.\"/>");
				txt.Append ("     <attr name=\"Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The location of the user.\"/>");
				// The description is split after its first letter, and the next literal completes
				// it.
				txt.Append ("     <attr name=\"Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"T");
				txt.Append ("he URL for the user's profile.\"/>");
				txt.Append ("     <attr name=\"Profile_Image_URL\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The URL for the image of the user.\"/>");
				txt.Append ("     <attr name=\"Protected\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The privacy flag of the user. If true, then the user's account is private and only their approved followers can read their tweets or see extended information about them.\"/>");
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The ISO language code of the user.\"/>");
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"When the user account was created.\"/>");
				txt.Append ("     <attr name=\"Friends_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The number of people this user is following.\"/>");
				txt.Append ("     <attr name=\"Followers_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The number of followers the user has.\"/>");
				txt.Append ("     <attr name=\"Favourites_Count\"      xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The number of favorites the user has.\"/>");
				txt.Append ("     <attr name=\"Statuses_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The number of status updates or tweets the user has made.\"/>");
				txt.Append ("     <attr name=\"UTC_Offset\"            xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The Coordinated Universal Time offset for the user in seconds.\"/>");
				// The element name is split: <att here and r next join to <attr.
				txt.Append ("     <att");
				txt.Append ("r name=\"Time_Zone\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The time zone of the user.\"/>");
				txt.Append ("     <attr name=\"Notifications\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if the user has notifications enabled.\"/>");
				txt.Append ("     <attr name=\"Geo_Enabled\"           xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if the user has geo-enabled turned on in their profile.\"/>");
				txt.Append ("     <attr name=\"Verified\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if the user account has been verified.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if the user is following you.\"/>");
				txt.Append ("     <attr name=\"Contributors_Enabled\"  xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if contributors are enabled for the account. Typically used in multiuser accounts.\"/>");
				txt.Append ("     <attr name=\"Follow_Request_Sent\"   xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"If the user is a protected user, this column indicates if the authenticated user has sent a request to follow them.\"/>");
				txt.Append ("     <attr name=\"Listed_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"The number of public lists a user is listed in. -1 if unknown.\"/>");
				// The description is split mid-word across this literal and the next.
				txt.Append ("     <attr name=\"Is_Translator\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"Boolean indicating if th");
				txt.Append ("e user contributes to translating Twitter in other languages.\"/>");
				// NextPageToken follows the same form as in the other list scripts.
				txt.Append ("    <attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"        references=\"\"                   desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("         ");
				// LookUpUsers and MaxUserLookup repeat the inputs and defaults declared in
				// Followers.
				txt.Append ("<input name=\"LookUpUsers\" description=\"A boolean indicating if you would like to additionally look up details about the user Ids returned. Normally only Ids will be returned from Twitter, but additional requests can be made to Twitter to retrieve user details.\" default=true/>");
				txt.Append ("    <input name=\"MaxUserLookup\" description=\"The maximum number of users to perform a lookup on. Each user lookup is limited to a maximum of 100 Ids per request.\" default=100/>");
				// The info block closes and the GET block opens in one fragment.
				txt.Append ("      </mirorel:info>      <mirorel:script method=\"GET\">");
				txt.Append ("    <!-- 100 is the maximum number of users that can be used with a lookup operation per request -->");
				// _input.limit is 100 here, against 5000 in Followers.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"100\"/>");
				// twitterUserFollowing handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterUserFollowing\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// POST sets twitterUserFollow.
				txt.Append ("    <mirorel:script method=\"POST\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterUserFollow\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// MERGE throws code 300 with its own message.
				txt.Append ("    <mirorel:script method=\"MERGE\">");
				txt.Append ("    <mirorel:throw code=300 desc=\"You cannot update information about another user.\"/>");
				txt.Append ("  </mirorel:script>");
				// DELETE sets twitterUserUnfollow.
				txt.Append ("    <mirorel:script method=\"DELETE\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterUserUnfollow\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as FOLLOWING.RSD.
				providerScripts.Add ("FOLLOWING.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// ListMembers
				txt = new System.Text.StringBuilder ();
				// ListMembers lists the users in a list with one GET block.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"ListMembers\" description=\"Query the members of a specified list.\">");
				// ID is the key with a columnsize of 30.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           columnsize=\"30\" desc=\"The Id of the user.\" />");
				// List_Id references Lists.ID, carries other:reflectvalue and a fixed default, and
				// is marked for appwizard. ListSubscribers declares the same default.
				txt.Append ("     <attr name=\"List_Id\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Lists.ID\"               other:reflectvalue=\"true\"      default=\"2031945\"   desc=\"The Id of the list. Used to specify the list Id to retrieve tweets from.\"  other:appwizard=\"true\"/>");
				txt.Append ("     <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"             desc=\"The name of the user.\"/>");
				// Screen_Name is required and references Users.Screen_Name.
				txt.Append ("     <attr name=\"Screen_Name\"           xs:type=\"string\"       readonly=\"true\"      required=\"true\"      references=\"Users.Screen_Name\"      desc=\"The screen name of the user.\"/>");
				txt.Append ("     <attr name=\"Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The location of the user.\"/>");
				txt.Append ("     <attr name=\"Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the user's profile.\"/>");
				txt.Append ("     <attr name=\"Profile_Image_URL\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the image of the user.\"/>");
				txt.Append ("     <attr name=\"Protected\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"The privacy flag of the user. If true, then the user's account is private and only their approved followers can read their tweets or see extended information about them.\"/>");
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The ISO language code of the user.\"/>");
				// Created_At is split after its readonly attribute, and the next literal supplies
				// required and desc.
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"  ");
				txt.Append ("    required=\"false\"     desc=\"When the user account was created.\"/>");
				txt.Append ("     <attr name=\"Friends_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of people this user is following.\"/>");
				txt.Append ("     <attr name=\"Followers_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of followers the user has.\"/>");
				txt.Append ("     <attr name=\"Favourites_Count\"      xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of favorites the user has.\"/>");
				txt.Append ("     <attr name=\"Statuses_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of status updates or tweets the user has made.\"/>");
				txt.Append ("     <attr name=\"UTC_Offset\"            xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The Coordinated Universal Time offset for the user in seconds.\"/>");
				txt.Append ("     <attr name=\"Time_Zone\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The time zone of the user.\"/>");
				txt.Append ("     <attr name=\"Notifications\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has notifications enabled.\"/>");
				txt.Append ("     <attr name=\"Geo_Enabled\"           xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has geo-enabled turned on in their profile.\"/>");
				txt.Append ("     <attr name=\"Verified\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user account has been verified.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is following you.\"/>");
				// The description is split mid-word across this literal and the next.
				txt.Append ("     <attr name=\"Contributors_Enabled\"  xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if contributors are enabled for the account. Typic");
				txt.Append ("ally used in multiuser accounts.\"/>");
				txt.Append ("     <attr name=\"Follow_Request_Sent\"   xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"If the user is a protected user, this column indicates if the authenticated user has sent a request to follow them.\"/>");
				txt.Append ("     <attr name=\"Listed_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of public lists a user is listed in. -1 if unknown.\"/>");
				txt.Append ("     <attr name=\"Is_Translator\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user contributes to translating Twitter in other languages.\"/>        ");
				// NextPageToken ends with trailing spaces, which are whitespace before the info
				// close.
				txt.Append ("<attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>  ");
				txt.Append ("        ");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment notes 20 results per page.
				txt.Append ("    <!-- 20 results return per page. -->");
				// _input.limit is 20.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"20\"/>");
				// twitterListMembers handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterListMembers\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as LISTMEMBERS.RSD.
				providerScripts.Add ("LISTMEMBERS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Lists
				txt = new System.Text.StringBuilder ();
				// Lists returns list records with one GET block calling twitterListAll.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Lists\" description=\"Query Twitter list information based on a set of criteria.\">");
				// ID is the key with a columnsize of 100. ListMembers and ListSubscribers point at
				// it through references="Lists.ID".
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           columnsize=\"100\" desc=\"The Id of the list.\" />");
				txt.Append ("     <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The name of the list.\"/>");
				// Full_Name is marked required.
				txt.Append ("     <attr name=\"Full_Name\"             xs:type=\"string\"       readonly=\"true\"      required=\"true\"      desc=\"The full name of the list.\"/>");
				txt.Append ("     <attr name=\"Slug\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The Slug or name of the list.\"/>");
				txt.Append ("     <attr name=\"Description\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"A description of the list.\"/>");
				txt.Append ("     <attr name=\"Subscriber_Count\"      xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of subscribers to the list.\"/>");
				txt.Append ("     <attr name=\"Member_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of members in the list.\"/>");
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     desc=\"When the list was created.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the authenticated user is following the list.\"/>");
				txt.Append ("     <attr name=\"Mode\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"What mode the list is set to.\"/>");
				// Owner_Id pairs with user_id and references Users.ID.
				txt.Append ("     <attr name=\"Owner_Id\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"           other:outputname=\"user_id\"            desc=\"User Id for the owner of the list.\"/>");
				// The column name is split: Owner_Name here, and the closing quote begins the next
				// literal.
				txt.Append ("     <attr name=\"Owner_Name");
				txt.Append ("\"            xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"         other:outputname=\"user_name\"          desc=\"Name for the owner of the list.\"/>");
				// Owner_Screen_Name pairs with user_screen_name.
				txt.Append ("     <attr name=\"Owner_Screen_Name\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Screen_Name\"  other:outputname=\"user_screen_name\"   desc=\"Screen name for the owner of the list.\"/>");
				txt.Append ("     <attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>  ");
				// Five inputs follow. The subscriber and member pairs select lists by Id or screen
				// name, and Owner_User_Id is an alternative way to name a list.
				txt.Append ("    <input name=\"Subscriber_Id\" description=\"Used to retrieve lists the specified User_Id is subscribed to.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Subscriber_Screen_Name\" description=\"Used to retrieve lists the specified User_Screen_Name is subscribed to.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Member_Id\" description=\"Used to retrieve lists the specified User_Id is a member of.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Member_Screen_Name\" description=\"Used to retrieve lists the specified User_Screen_Name is a member of.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Owner_User_Id\" description=\"Alternative method of specifying a list. Use this with a Slug to specify a list without the List_Id.\" other:appwizard=\"true\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment ties the page size of 20 to the case where a Member_Id or
				// Member_Screen_Name is given.
				txt.Append ("    <!-- 20 is the maximum number of lists that will be displayed per page when a Member_Id or Member_Screen_Name is specified. -->");
				// _input.limit is 20.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"20\"/>");
				// twitterListAll handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterListAll\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as LISTS.RSD.
				providerScripts.Add ("LISTS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// ListSubscribers
				txt = new System.Text.StringBuilder ();
				// ListSubscribers lists a list's subscribers in the same shape as ListMembers.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"ListSubscribers\" description=\"Query the subscribers to a specified list.\">");
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           columnsize=\"30\" desc=\"The Id of the user.\" />");
				// List_Id carries the same fixed default as in ListMembers, with the attributes in
				// a different order.
				txt.Append ("     <attr name=\"List_Id\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Lists.ID\"                    default=\"2031945\"   other:reflectvalue=\"true\"      desc=\"Used to specify the list Id to retrieve tweets from.\" other:appwizard=\"true\"/>");
				txt.Append ("     <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"                  desc=\"The name of the user.\"/>");
				txt.Append ("     <attr name=\"Screen_Name\"           xs:type=\"string\"       readonly=\"true\"      required=\"true\"      references=\"Users.Screen_Name\"           desc=\"The screen name of the user.\"/>");
				txt.Append ("     <attr name=\"Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The location of the user.\"/>");
				txt.Append ("     <attr name=\"Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the user's profile.\"/>");
				txt.Append ("     <attr name=\"Profile_Image_URL\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the image of the user.\"/>");
				txt.Append ("     <attr name=\"Protected\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"The privacy flag of the user. If true, then the user's account is private and only their approved followers can read their tweets or see extended information about them.\"/>");
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The ISO language code of the user.\"/>");
				// Created_At is split after readonly, and the next literal supplies the rest of
				// the element.
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"");
				txt.Append ("      required=\"false\"     desc=\"When the user account was created.\"/>");
				txt.Append ("     <attr name=\"Friends_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of people this user is following.\"/>");
				txt.Append ("     <attr name=\"Followers_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of followers the user has.\"/>");
				txt.Append ("     <attr name=\"Favourites_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of favorites the user has.\"/>");
				txt.Append ("     <attr name=\"Statuses_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of status updates or tweets the user has made.\"/>");
				txt.Append ("     <attr name=\"UTC_Offset\"            xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The Coordinated Universal Time offset for the user in seconds.\"/>");
				txt.Append ("     <attr name=\"Time_Zone\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The time zone of the user.\"/>");
				txt.Append ("     <attr name=\"Notifications\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has notifications enabled.\"/>");
				txt.Append ("     <attr name=\"Geo_Enabled\"           xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has geo-enabled turned on in their profile.\"/>");
				txt.Append ("     <attr name=\"Verified\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user account has been verified.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is following you.\"/>");
				// The description is split mid-word across this literal and the next.
				txt.Append ("     <attr name=\"Contributors_Enabled\"  xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if contributors are enabled for the account. Ty");
				txt.Append ("pically used in multiuser accounts.\"/>");
				txt.Append ("     <attr name=\"Follow_Request_Sent\"   xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"If the user is a protected user, this column indicates if the authenticated user has sent a request to follow them.\"/>");
				txt.Append ("     <attr name=\"Listed_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of public lists a user is listed in. -1 if unknown.\"/>");
				txt.Append ("     <attr name=\"Is_Translator\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user contributes to translating Twitter in other languages.\"/>        ");
				txt.Append ("<attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>  ");
				txt.Append ("        ");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				txt.Append ("    <!-- 20 is the maximum number of results returned per page. -->");
				// _input.limit is 20, as the XML comment above it states.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"20\"/>");
				// twitterListSubscribers handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterListSubscribers\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as LISTSUBSCRIBERS.RSD.
				providerScripts.Add ("LISTSUBSCRIBERS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Mentions
				txt = new System.Text.StringBuilder ();
				// Mentions lists tweets that mention the authenticated user, with one GET block.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Mentions\" description=\"Query the most recent mentions (tweet containing @username) for the authenticating user.\">");
				// ID pairs with id_str and has a columnsize of 100.
				txt.Append ("    <attr name=\"ID\"                     xs:type=\"string\"       readonly=\"true\"      key=\"true\"           other:outputname=\"id_str\"  columnsize=\"100\" desc=\"The Id of the status update or tweet. Set this value when inserting to instead retweet an existing tweet.\" />");
				// IDLong pairs with id and is explicitly marked key="false".
				txt.Append ("     <attr name=\"IDLong\"                 xs:type=\"long\"         readonly=\"false\"     key=\"false\"          other:outputname=\"id\"      desc=\"The long type Id of the status update or tweet.\" />");
				txt.Append ("     <attr name=\"Created_At\"             xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     desc=\"When the tweet was made.\"/>");
				// Text pairs with full_text.
				txt.Append ("     <attr name=\"Text\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:outputname=\"full_text\"   desc=\"The text of the tweet.\"/>");
				txt.Append ("     <attr name=\"Source\"                 xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Source of the tweet.\"/>");
				txt.Append ("     <attr name=\"Favorited\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Favorite_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The approximate number of times this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Retweet_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of times the tweet has been retweeted.\"/>");
				// Retweeted_Status_Id is empty when the tweet is not a retweet, per its
				// description.
				txt.Append ("     <attr name=\"Retweeted_Status_Id\"    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Id of the tweet which was retweeted by this one. Empty if the current tweet is not a retweet.\"/>");
				// User_Id is split after readonly, and the next literal supplies required,
				// references and desc.
				txt.Append ("     <attr name=\"User_Id\"                xs:type=\"string\"       readonly=\"true\"      ");
				txt.Append ("required=\"false\"     references=\"Users.ID\"               desc=\"Id of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"User_Name\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"             desc=\"Name of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"User_Screen_Name\"       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Screen_Name\"      desc=\"Screen name of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"User_Location\"          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Location of the user who made the tweet.\"/>");
				txt.Append ("     <attr name=\"User_Profile_URL\"       xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"URL to the profile of the user who made the tweet.\"/>");
				// The trailing spaces are whitespace before the User_Mentions element.
				txt.Append ("     <attr name=\"User_Profile_Image_URL\" xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"URL to the user's profile image.\"/>  ");
				// User_Mentions, URLs and Hashtags read from the /entities paths as aggregates.
				txt.Append ("   <attr name=\"User_Mentions\"          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/user_mentions\"   desc=\"Mentions of other users in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"URLs\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/urls\"            desc=\"URLs in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"Hashtags\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/hashtags\"        desc=\"Hashtags in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>");
				// The NextPageToken description is split mid-word across this literal and the
				// next.
				txt.Append ("     <attr name=\"NextPageToken\"          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to ret");
				txt.Append ("rieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("         ");
				// Min_ID and Max_ID inputs bound the Id range of the results.
				txt.Append ("<input name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or newer than the creation date of the specified Id will be returned. The Min_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or older than the creation date of the specified Id will be returned. The Max_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("        ");
				txt.Append ("<input name=\"Include_Entities\" description=\"Boolean indicating whether or not to include entities such as URLs, hashtags, and user mentions in the response.\" default=\"false\" values=\"true,false\"/>");
				// Include_Retweets defaults to true.
				txt.Append ("        <input name=\"Include_Retweets\" description=\"Boolean indicating whether or not to include retweets in the result set.\" default=\"true\" values=\"true,false\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment names 200 as the page size.
				txt.Append ("    <!-- 200 is the maximum number of results results returned per page. -->");
				// _input.limit is 200.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"200\"/>");
				// twitterStatusMentions handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusMentions\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as MENTIONS.RSD.
				providerScripts.Add ("MENTIONS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Retweets
				txt = new System.Text.StringBuilder ();
				// Retweets lists retweets of the authenticated user's tweets, with one GET block.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Retweets\" description=\"Query a list of retweets of the authenticated user.\">");
				// ID pairs with id_str and has a columnsize of 30.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           other:outputname=\"id_str\"   columnsize=\"30\" desc=\"The Id of the status update or tweet.\" />");
				// IDLong is typed long, pairs with id, and is readonly here.
				txt.Append ("     <attr name=\"IDLong\"                xs:type=\"long\"         readonly=\"true\"      required=\"false\"     other:outputname=\"id\"       desc=\"The long type Id of the status update or tweet.\" />");
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     desc=\"When the tweet was made.\"/>");
				// Text pairs with full_text and is the one column here not marked readonly.
				txt.Append ("     <attr name=\"Text\"                  xs:type=\"string\"       readonly=\"false\"     required=\"false\"     other:outputname=\"full_text\"   desc=\"The text of the tweet.\"/>");
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Language code the tweet was made in.\"/>");
				txt.Append ("     <attr name=\"Source\"                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Source of the tweet.\"/>");
				txt.Append ("     <attr name=\"Favorited\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Favorite_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The approximate number of times this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Retweeted\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if this tweet has been retweeted.\"/>");
				txt.Append ("     <attr name=\"Retweet_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of times the tweet has been retweeted.\"/>");
				// Retweeted_Status_Id is split after readonly, and the next literal continues the
				// element.
				txt.Append ("     <attr name=\"Retweeted_Status_Id\"   xs:type=\"string\"       readonly=\"true\" ");
				txt.Append ("     required=\"false\"     desc=\"Id of the tweet which was retweeted by this one. Empty if the current tweet is not a retweet.\"/>");
				txt.Append ("     <attr name=\"Truncated\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if this tweet has been truncated.\"/>");
				txt.Append ("     <attr name=\"Filter_Level\"          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Indicates the maximum value that may be used and still stream this tweet.\"/>");
				txt.Append ("     <attr name=\"Possibly_Sensitive\"    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"This field is available only when a tweet contains a link. The meaning of the field does not pertain to the tweet content itself, but instead it is an indicator that the URL contained in the tweet may contain content or media identified as sensitive content.\"/>");
				txt.Append ("     <attr name=\"Withheld_Copyright\"    xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"When present and set to true, it indicates that this piece of content has been withheld due to a DMCA complaint.\"/>");
				// Withheld_Scope and Withheld_In_Countries are plain string columns.
				txt.Append ("     <attr name=\"Withheld_Scope\"          xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"When present, this column indicates whether the content being withheld is the status or a user.\"/>");
				txt.Append ("     <attr name=\"Withheld_In_Countries\"   xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"A list of uppercase, two-letter country codes of the countries this content is withheld from.\"/>");
				// Contributors is an aggregate read from /contributors with a columnsize of 5000.
				txt.Append ("     <attr name=\"Contributors\"            xs:type=\"string\"      readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/contributors\"           desc=\"An XML collection of user objects (usually only one) indicating users who contributed to the authorship of the tweet, on behalf of the official tweet author.\"   columnsize=\"5000\"/>");
				// The type value is split: st here and ring next join to string.
				txt.Append ("     <attr name=\"Coordinates_Coordinates\" xs:type=\"st");
				txt.Append ("ring\"      readonly=\"true\"      required=\"false\"     desc=\"The geographic coordinates of this tweet (longitude first, then latitude).\"/>");
				txt.Append ("     <attr name=\"Coordinates_Type\"        xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The type of coordinate, if applicable.\"/>");
				// This single literal carries several complete elements and ends mid-description,
				// so the next literal must follow it directly.
				txt.Append ("     <attr name=\"Place_Full_Name\"         xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The full name of the location of this tweet (city and state).\"/>    <attr name=\"Place_Country\"           xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"The country of origin of this tweet.\"/>    <attr name=\"Current_User_Retweet_Id\" xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"Details the tweet Id of the authenticated user's own retweet (if it exists) of this tweet.\"/>     <attr name=\"Scopes\"                  xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"A set of key-value pairs indicating the intended contextual delivery of the containing tweet. Currently used by Twitter's promoted products.\"/>     <attr name=\"In_Reply_To_Status_Id\"   xs:type=\"string\"      readonly=\"true\"      required=\"false\"     desc=\"Represents the Id of the original status if this tweet is in reply to another.\"/>     <attr name=\"User_Id\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"             desc=\"Id of the user who made the tweet. Use this in the WHERE clause to get retweets for a specific user other than the authenticated user.\"/>     <attr name=\"User_Name\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"           desc=\"Name of the user who made the tweet.\"/>     <attr name=\"User_Screen_Name\"      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Screen_Name\"    desc=\"Screen name of the u");
				// This literal completes the description left open above, then carries the rest of
				// the user and entity columns and NextPageToken.
				txt.Append ("ser who made the tweet.\"/>     <attr name=\"User_Location\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Location of the user who made the tweet.\"/>     <attr name=\"User_Profile_URL\"      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"URL to the user who made the tweet.\"/>     <attr name=\"User_Profile_Image_Url\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"URL to the profile image for the user who made the tweet.\"/>     <attr name=\"User_Mentions\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/user_mentions\"   desc=\"Mentions of other users in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>     <attr name=\"URLs\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/urls\"            desc=\"URLs in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>     <attr name=\"Hashtags\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"     other:relativexpath=\"/entities/hashtags\"        desc=\"Hashtags in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>     <attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("         ");
				// The Min_ID description is split across this literal and the next, and the joined
				// text reads as one sentence.
				txt.Append ("<input name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only retweets that are equal to or newer than the creation date of the specified Id will be returned. The");
				txt.Append (" Min_Id must be a valid number but does not need to be a valid retweet Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only retweets that are equal to or older than the creation date of the specified Id will be returned. The Max_Id must be a valid number but does not need to be a valid retweet Id.\"/>");
				txt.Append ("    <input name=\"Include_Entities\" description=\"Boolean indicating whether or not to include entities such as URLs, hashtags, and user mentions in the response.\" default=\"false\" values=\"true,false\"/>");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment names 100 as the page size.
				txt.Append ("    <!-- 100 is the maximum number of results return per page. -->");
				// _input.limit is 100.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"100\"/>");
				// twitterStatusRetweetsOfMe handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusRetweetsOfMe\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as RETWEETS.RSD.
				providerScripts.Add ("RETWEETS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Sys_Connect
				txt = new System.Text.StringBuilder ();
				// Sys_Connect is the shortest table script. Its info block has a title and
				// description but no columns.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Sys_Connect\" description=\"This is a system table that you can use to test a connection.\">");
				txt.Append ("  </mirorel:info>  ");
				// The call names twitteradoTestConnection. It has no output attribute and no push,
				// and it sits directly under the root, not inside a method block.
				txt.Append ("  <mirorel:call op=\"twitteradoTestConnection\"/>");
				// With no inner method block, a single closing tag ends the script.
				txt.Append ("  </mirorel:script>");
				// Registered as SYS_CONNECT.RSD.
				providerScripts.Add ("SYS_CONNECT.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Trends
				txt = new System.Text.StringBuilder ();
				// Trends lists trending topics with one GET block calling twitterTrends.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Trends\" description=\"Query the daily trending topics from Twitter.\">");
				// ID is the key with a columnsize of 100. Its description gives the syntax of the
				// Id as Date | #.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           columnsize=\"100\" desc=\"A unique Id for the trending topic, denoted by the syntax Date | #\" />");
				txt.Append ("     <attr name=\"Date\"                  xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     desc=\"The date for the trending topic.\"/>");
				txt.Append ("     <attr name=\"Topic\"                 xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The name of the trending topic.\"/>");
				// WoeId is a readonly string. Its description suggests supplying it to save a
				// lookup request.
				txt.Append ("    <attr name=\"WoeId\"                 xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"A Where on Earth Id for the location the topic is trending. Input this to keep from making an extra request to get the woeId from Twitter each time.\"/>");
				txt.Append ("    <attr name=\"Country\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The country the topic is trending in.\"/>");
				txt.Append ("    <attr name=\"CountryCode\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The country code the topic is trending in.\"/>");
				// Latitude and Longitude are string columns with literal default values.
				txt.Append ("    <attr name=\"Latitude\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The latitude where trends are being searched for.\"   default=\"40.7142\"/>");
				txt.Append ("    <attr name=\"Longitude\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The longitude where trends are being searched for.\"  default=\"-74.0064\"/>");
				txt.Append ("    <attr name=\"Search_Terms\"          xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The search terms you would need to search for this trending topic.\"/>");
				// The Events description is split mid-word across this literal and the next.
				txt.Append ("    <attr name=\"Events\"                xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Any events associated with the to");
				txt.Append ("pic.\"/>");
				txt.Append ("    <attr name=\"Url\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"A URL to the Twitter search for this topic.\"/>");
				txt.Append ("    <attr name=\"Promoted_Content\"      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Any promoted content that is associated with the topic.\"/>");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// _input.limit is 100. No XML comment explains the value here.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"100\"/>");
				// twitterTrends handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterTrends\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as TRENDS.RSD.
				providerScripts.Add ("TRENDS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Tweets
				txt = new System.Text.StringBuilder ();
				// Tweets declares GET, MERGE, POST and DELETE blocks. It carries the widest set of
				// inputs among the table scripts.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				// Whitespace only before the info block.
				txt.Append ("                                                                                                                      ");
				txt.Append ("<mirorel:info title=\"Tweets\" description=\"Create, delete, and query status updates and tweets from the authenticated user.\">                                                           ");
				// ID is the key, is not readonly, and has a columnsize of 30. Its description ties
				// setting it on insert to a retweet.
				txt.Append ("<attr name=\"ID\"                              xs:type=\"string\"       readonly=\"false\"     key=\"true\"                                          columnsize=\"30\"                                                             desc=\"The Id of the status update or tweet. Set this value when inserting to retweet an existing tweet.\" />");
				// IDLong here is typed string and reads from /id_str through relativexpath. In
				// Favorites, Mentions and Retweets it is typed long and paired with id.
				txt.Append ("     <attr name=\"IDLong\"                          xs:type=\"string\"         readonly=\"false\"     required=\"false\"   other:relativexpath=\"/id_str\"                                                                              desc=\"The long type Id of the status update or tweet.\" />");
				// SearchTerms carries other:reflectvalue, a columnsize of 200 and other:appwizard.
				// Its description says it cannot be combined with Screen_Name or User_Id.
				txt.Append ("    <attr name=\"SearchTerms\"                     xs:type=\"string\"       readony=\"true\"       required=\"false\"     other:reflectvalue=\"true\"      columnsize=\"200\"             other:appwizard=\"true\"                         description=\"The SearchTerms to search against. This cannot be used with the Screen_Name or User_Id inputs. For more information on using the advanced query operators, see the Twitter API documentation here: https://dev.twitter.com/docs/using-search. Roughly 1500 results can be returned using the SearchTerms.\"/>");
				txt.Append ("    <attr name=\"Created_At\"                      xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"                                                                                                                desc=\"When the tweet was made.\"/>");
				// Text pairs with full_text and is not readonly.
				txt.Append ("     <attr name=\"Text\"                            xs:type=\"string\"       readonly=\"false\"     required=\"false\"                                    other:outputname=\"full_text\"                                               desc=\"The text of the tweet.\"/>");
				txt.Append ("     <attr name=\"Lang\"                            xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Language code the tweet was made in.\"/>");
				txt.Append ("     <attr name=\"Source\"                          xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Source of the tweet.\"/>");
				txt.Append ("     <attr name=\"Favorited\"                       xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Boolean indicating if this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Favorite_Count\"                  xs:type=\"integer\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The approximate number of times this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Retweeted\"                       xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Boolean indicating if this tweet has been retweeted.\"/>");
				txt.Append ("     <attr name=\"Retweet_Count\"                   xs:type=\"integer\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The number of times the tweet has been retweeted.\"/>");
				txt.Append ("     <attr name=\"Retweeted_Status_Id\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                               desc=\"Id of the tweet which was retweeted by this one. Empty if the current tweet is not a retweet.\"/>");
				txt.Append ("     <attr name=\"Truncated\"                       xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Boolean indicating if this tweet has been truncated.\"/>");
				// Filter_Level is a readonly string; TweetStream has both a column and an input
				// with this name.
				txt.Append ("     <attr name=\"Filter_Level\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Indicates the maximum value of the Filter_Level parameter that can be used and still stream this tweet.\"/>");
				txt.Append ("     <attr name=\"Possibly_Sensitive\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"This field is available only when a tweet contains a link. The meaning of the field does not pertain to the tweet content itself, but instead it is an indicator that the URL contained in the tweet may contain content or media identified as sensitive content.\"/>");
				txt.Append ("     <attr name=\"Withheld_Copyright\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"                                                                                                                desc=\"When present and set to true, indicates that this piece of content has been withheld due to a DMCA complaint.\"/>");
				txt.Append ("     <attr name=\"Withheld_Scope\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"When present, indicates whether the content being withheld is the status or a user.\"/>");
				// The type value is split: string here, and its closing quote starts the next
				// literal.
				txt.Append ("     <attr name=\"Withheld_In_Countries\"           xs:type=\"string");
				txt.Append ("\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"A list of uppercase, two-letter country codes this content is withheld from.\"/>");
				// Contributors is an aggregate from /contributors with a columnsize of 5000.
				txt.Append ("     <attr name=\"Contributors\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:isaggregate=\"true\"       columnsize=\"5000\"            other:relativexpath=\"/contributors\"            desc=\"An XML collection of user objects (usually only one) indicating users who contributed to the authorship of the tweet, on behalf of the official tweet author.\"/>");
				txt.Append ("     <attr name=\"Coordinates_Coordinates\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The geographic coordinates of this tweet (longitude first, then latitude).\"/>");
				txt.Append ("     <attr name=\"Coordinates_Type\"                xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The type of coordinate, if applicable.\"/>");
				// This literal carries several elements and ends inside the padding of
				// Current_User_Retweet_Id.
				txt.Append ("     <attr name=\"Place_Full_Name\"                 xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The full name of the location of this tweet (city and state).\"/>    <attr name=\"Place_Country\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"The country of origin of this tweet.\"/>    <attr name=\"Current_User_Retweet_Id\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                           ");
				// This literal completes Current_User_Retweet_Id, then adds Scopes,
				// In_Reply_To_Status_Id and the From_User columns, which read from /user paths.
				txt.Append ("                                                     desc=\"Details the tweet Id of the authenticated user's own retweet (if it exists) of this tweet.\"/>     <attr name=\"Scopes\"                          xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"A set of key-value pairs indicating the intended contextual delivery of the containing tweet. Currently used by Twitter's promoted products.\"/>     <attr name=\"In_Reply_To_Status_Id\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                desc=\"Represents the Id of the original status if this tweet is in reply to another.\"/>     <attr name=\"From_User_Id\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"                                      other:relativexpath=\"/user/id\"                  desc=\"Id of the user who made the tweet. Use this in the WHERE clause to get tweets for the specified user.\"/>     <attr name=\"From_User_Screen_Name\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Screen_Name\"                             other:relativexpath=\"/user/screen_name\"         desc=\"Screen name of the user who made the tweet. Use this in the WHERE clause to get tweets for the specified user.\"/>     <attr name=\"From_User_Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Name\"                                    other:relativexpath=\"/user/name\"                desc=\"Name of the user who made the tweet.\"/>     <attr name=\"From_User_Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                              ");
				// This literal carries the profile and To_User columns and the User_Mentions and
				// URLs aggregates, and ends mid-name on Hashtag.
				txt.Append ("                  other:relativexpath=\"/user/location\"            desc=\"Location of the user who made the tweet.\"/>     <attr name=\"From_User_Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                other:relativexpath=\"/user/url\"                 desc=\"URL to the user who made the tweet. This is not returned when a SearchTerms is specified.\"/>    <attr name=\"From_User_Profile_Image_Url\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                other:relativexpath=\"/user/profile_image_url\"   desc=\"URL to the profile image for the from user.\"/>     <attr name=\"To_User_Id\"                      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.ID\"                                                                                      desc=\"Id of the user who made the tweet. Use this in the WHERE clause to get tweets for the specified user.\"/>     <attr name=\"To_User_Screen_Name\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     references=\"Users.Screen_Name\"                                                                             desc=\"Screen name of the user who made the tweet.\"/>     <attr name=\"User_Mentions\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     columnsize=\"5000\"              other:isaggregate=\"true\"    other:relativexpath=\"/entities/user_mentions\"   desc=\"Mentions of other users in the tweet, returned as an XML aggregate.\"/>     <attr name=\"URLs\"                            xs:type=\"string\"       readonly=\"true\"      required=\"false\"     columnsize=\"5000\"              other:isaggregate=\"true\"    other:relativexpath=\"/entities/urls\"            desc=\"URLs in the tweet, returned as an XML aggregate.\"/>     <attr name=\"Hashtag");
				// This literal completes Hashtags and adds a Media aggregate from /entities/media,
				// a column no other script declares, then NextPageToken.
				txt.Append ("s\"                        xs:type=\"string\"       readonly=\"true\"      required=\"false\"     columnsize=\"5000\"              other:isaggregate=\"true\"    other:relativexpath=\"/entities/hashtags\"        desc=\"Hashtags in the tweet, returned as an XML aggregate.\"/>     <attr name=\"Media\"                           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     columnsize=\"5000\"              other:isaggregate=\"true\"    other:relativexpath=\"/entities/media\"           desc=\"Media in the tweet, returned as an XML aggregate.\"/>     <attr name=\"NextPageToken\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"                                                                                                                                       desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified when using the NextPageToken.\"/>");
				txt.Append ("         ");
				// Min_ID and Max_ID bound the Id range, as in the other timeline scripts.
				txt.Append ("<input name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or newer than the creation date of the specified Id will be returned. The Min_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only tweets that are equal to or older than the creation date of the specified Id will be returned. The Max_Id must be a valid number but does not need to be a valid tweet Id.\"/>");
				txt.Append ("        ");
				// Include_Entities defaults to false.
				txt.Append ("<input name=\"Include_Entities\" description=\"Boolean indicating whether or not to include entities such as URLs, hashtags, and user mentions in the response.\" default=\"false\" values=\"true,false\"/>");
				txt.Append ("        ");
				// The description attribute is split between its name and its value; the next
				// literal begins with the quoted value.
				txt.Append ("<input name=\"Include_Retweets\" description=");
				txt.Append ("\"Boolean indicating whether or not to include retweets in the result set. Only useful when no filters are specified (listing own tweets), From_User_Id, From_User_Screen_Name are specified (listing a user's tweets) or when List_Id is specified (listing the tweets from a list of User ids). Has no effect when used with SearchTerms. By default twitter includes retweets.\" default=\"true\" values=\"true,false\"/>");
				txt.Append ("        ");
				// Result_Type lists popular and recent and is marked for appwizard.
				txt.Append ("<input name=\"Result_Type\" description=\"Indicates the type of results to return when using a SearchTerms. Currently Twitter has only popular and recent results.\" value=\"popular,recent\" other:appwizard=\"true\"/>");
				txt.Append ("        ");
				// List_Id is an input here, not a column as in ListMembers.
				txt.Append ("<input name=\"List_Id\" description=\"Used to specify the list Id to retrieve tweets from. This value does not work with SearchTerms, Screen_Name, or User_Id.\" other:appwizard=\"true\"/>");
				// Slug, Owner_User_Id and Owner_Screen_Name are inputs for naming a list without a
				// List_Id.
				txt.Append ("    <input name=\"Slug\" description=\"Alternative method of specifying a list. Use this in with an Owner_User_Id and Owner_Screen_Name to specify a list without a List_Id.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Owner_User_Id\" description=\"Alternative method of specifying a list. Use this with a Slug to specify a list without the list Id.\" other:appwizard=\"true\"/>");
				txt.Append ("    <input name=\"Owner_Screen_Name\" description=\"Alternative method of specifying a list. Use this with a Slug to specify a list without the List_Id.\" other:appwizard=\"true\"/>  ");
				// The Geocode description is split inside its example, so the closing quote and
				// appwizard attribute arrive in the next literal.
				txt.Append ("  <input name=\"Geocode\" description=\"If this parameter is used with a SearchTerms, the query will return tweets from the specified geographical location. The geocode is specified in this manner: Lat,Long,Radius. For example: 37.781157,-122.398720,25mi");
				txt.Append ("\" other:appwizard=\"true\"/>");
				// RetweetId names an existing tweet to retweet when posting.
				txt.Append ("    <input name=\"RetweetId\" description=\"When making a new tweet, specify this value to retweet the specified tweet.\"/>");
				txt.Append ("    ");
				// MediaId# and MediaFilePath# end in a # sign. UploadMedia declares names of the
				// same form.
				txt.Append ("<input name=\"MediaId#\" description=\"The media Ids to associate with the tweet. You may include up to 4 photos or 1 animated GIF or 1 video in a tweet.\"/>");
				// The description is split after its first letter, and the next literal completes
				// it.
				txt.Append ("    <input name=\"MediaFilePath#\" description=\"T");
				txt.Append ("he media file path to associate with the tweet. You may include up to 4 photos or 1 animated GIF or 1 video in a tweet.\"/>");
				txt.Append ("    ");
				txt.Append ("    ");
				// EnvType defaults to 30day and allows 30day or fullarchive.
				txt.Append ("<input name=\"EnvType\" desc=\"The environment type you want to use.\" default=\"30day\" values=\"30day,fullarchive\" />");
				// DevEnvironment is a plain input without a default.
				txt.Append ("    <input name=\"DevEnvironment\" desc=\"To begin using the new Premium APIs, you need to setup one or more dev environments for the endpoint and connect it to an app.\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment ties the page size to searches that use SearchTerms.
				txt.Append ("    <!-- 100 is the maximum number of results returned per page using the SearchTerms. -->");
				// _input.limit is 100.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"100\"/>");
				// twitterStatusHomeTimeline handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusHomeTimeline\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// MERGE throws code 300.
				txt.Append ("    <mirorel:script method=\"MERGE\">");
				txt.Append ("    <mirorel:throw code=300 desc=\"Updates cannot be performed on tweets.\"/>");
				txt.Append ("  </mirorel:script>");
				// POST sets twitterStatusUpdate.
				txt.Append ("    <mirorel:script method=\"POST\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusUpdate\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				// DELETE sets twitterStatusDelete.
				txt.Append ("    <mirorel:script method=\"DELETE\">");
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusDelete\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as TWEETS.RSD. AdPromotedTweets points at this script through
				// references="Tweets.ID".
				providerScripts.Add ("TWEETS.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// TweetStream
				txt = new System.Text.StringBuilder ();
				// TweetStream reads streamed tweets with one GET block. Its columns omit the
				// readonly and required attributes.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"TweetStream\" description=\"Query public data flowing through Twitter.\">");
				// ID has a columnsize of 30 but no key attribute.
				txt.Append ("    <attr name=\"ID\"                            xs:type=\"string\"       columnsize=\"30\" desc=\"The Id of the status update or tweet. Set this value when inserting to retweet an existing tweet.\" />");
				txt.Append ("     <attr name=\"Created_At\"                    xs:type=\"datetime\"                                                                                           desc=\"When the tweet was made.\"/>");
				txt.Append ("     <attr name=\"Text\"                          xs:type=\"string\"                                                                                             desc=\"The text of the tweet.\"/>");
				txt.Append ("     <attr name=\"Lang\"                          xs:type=\"string\"                                                                                             desc=\"Language code the tweet was made in.\"/>");
				txt.Append ("     <attr name=\"Source\"                        xs:type=\"string\"                                                                                             desc=\"Source of the tweet.\"/>");
				txt.Append ("     <attr name=\"Favorited\"                     xs:type=\"boolean\"                                                                                            desc=\"Boolean indicating if this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Favorite_Count\"                xs:type=\"integer\"                                                                                            desc=\"The approximate number of times this tweet has been favorited.\"/>");
				txt.Append ("     <attr name=\"Retweeted\"                     xs:type=\"boolean\"                                                                                            desc=\"Boolean indicating if this tweet has been retweeted.\"/>");
				// The Retweet_Count description is split after its first word, and the next
				// literal continues it.
				txt.Append ("     <attr name=\"Retweet_Count\"                 xs:type=\"integer\"                                                                                            desc=\"The");
				txt.Append (" number of times the tweet has been retweeted.\"/>");
				txt.Append ("     <attr name=\"Retweeted_Status_Id\"           xs:type=\"string\"                                                                                             desc=\"Id of the tweet which was retweeted by this one. Empty if the current tweet is not a retweet.\"/>");
				txt.Append ("     <attr name=\"Truncated\"                     xs:type=\"boolean\"                                                                                            desc=\"Boolean indicating if this tweet has been truncated.\"/>");
				txt.Append ("     <attr name=\"Filter_Level\"                  xs:type=\"string\"                                                                                             desc=\"Indicates the maximum value of the Filter_Level parameter that can be used and still stream this tweet.\"/>");
				txt.Append ("     <attr name=\"Possibly_Sensitive\"            xs:type=\"string\"                                                                                             desc=\"This field is available only when a tweet contains a link. The meaning of the field does not pertain to the tweet content itself, but instead it is an indicator that the URL contained in the tweet may contain content or media identified as sensitive content.\"/>");
				// Contributors is an aggregate from /contributors; its description speaks of JSON.
				txt.Append ("     <attr name=\"Contributors\"                  xs:type=\"string\"       other:isaggregate=\"true\"           other:relativexpath=\"/contributors\"                desc=\"A JSON collection of user objects (usually only one) indicating users who contributed to the authorship of the tweet, on behalf of the official tweet author.\"      columnsize=\"5000\"/>");
				txt.Append ("     <attr name=\"Coordinates_Coordinates\"       xs:type=\"string\"                                                                                             desc=\"The geographic coordinates of this tweet (longitude first, then latitude).\"/>");
				// Coordinates_Type is split inside its padding, and the next literal supplies
				// desc.
				txt.Append ("     <attr name=\"Coordinates_Type\"              xs:type=\"string\"                                                                                    ");
				txt.Append ("         desc=\"The type of coordinate, if applicable.\"/>");
				// This literal carries several elements, including In_Reply_To_User_Id, which no
				// other script declares, and ends mid-description on From_User_Name.
				txt.Append ("     <attr name=\"Place_Full_Name\"               xs:type=\"string\"                                                                                             desc=\"The full name of the location of this tweet (city and state).\"/>    <attr name=\"Place_Country\"                 xs:type=\"string\"                                                                                             desc=\"The country of origin of this tweet.\"/>    <attr name=\"Current_User_Retweet_Id\"       xs:type=\"string\"                                                                                             desc=\"Details the tweet Id of the authenticated users own retweet (if it exists) of this tweet.\"/>     <attr name=\"In_Reply_To_Status_Id\"         xs:type=\"string\"                                                                                             desc=\"Represents the Id of the original status if this tweet is in reply to another.\"/>     <attr name=\"In_Reply_To_User_Id\"           xs:type=\"string\"                                                                                             desc=\"Represents the Id of the original user if this tweet is in reply to another.\"/>     <attr name=\"From_User_Id\"                  xs:type=\"string\"       references=\"Users.ID\"              other:relativexpath=\"/user/id\"                     desc=\"Id of the user who made the tweet. Use this in the WHERE clause to get tweets for the specified user.\"/>     <attr name=\"From_User_Screen_Name\"         xs:type=\"string\"       references=\"Users.Screen_Name\"     other:relativexpath=\"/user/screen_name\"            desc=\"Screen name of the user who made the tweet. Use this in the WHERE clause to get tweets for the specified user.\"/>     <attr name=\"From_User_Name\"                xs:type=\"string\"       references=\"Users.Name\"            other:relativexpath=\"/user/name\"                   desc=\"Name of t");
				// This literal completes From_User_Name, adds the profile and entity columns, and
				// begins the Follow and Track filter columns, which carry other:supportedoperators
				// with the value "=".
				txt.Append ("he user who made the tweet.\"/>     <attr name=\"From_User_Location\"            xs:type=\"string\"                                          other:relativexpath=\"/user/location\"               desc=\"Location of the user who made the tweet.\"/>     <attr name=\"From_User_Profile_URL\"         xs:type=\"string\"                                          other:relativexpath=\"/user/url\"                    desc=\"URL to the user who made the tweet. This is not returned when a SearchTerms is specified.\"/>    <attr name=\"From_User_Profile_Image_Url\"   xs:type=\"string\"                                          other:relativexpath=\"/user/profile_image_url\"      desc=\"URL to the profile image for the from user.\"/>     <attr name=\"User_Mentions\"                 xs:type=\"string\"       other:isaggregate=\"true\"           other:relativexpath=\"/entities/user_mentions\"      desc=\"Mentions of other users in the tweet, returned as an JSON aggregate.\"  columnsize=\"5000\"/>     <attr name=\"URLs\"                          xs:type=\"string\"       other:isaggregate=\"true\"           other:relativexpath=\"/entities/urls\"               desc=\"URLs in the tweet, returned as an XML aggregate.\"   columnsize=\"5000\"/>     <attr name=\"Hashtags\"                      xs:type=\"string\"       other:isaggregate=\"true\"           other:relativexpath=\"/entities/hashtags\"           desc=\"Hashtags in the tweet, returned as an XML aggregate.\"    columnsize=\"5000\"/>         <attr name=\"Follow\"                        xs:type=\"string\"                                                                                             description=\"A comma separated list of user IDs, indicating the users whose Tweets should be delivered on the stream. Following protected users is not supported.\"           other:supportedoperators=\"=\"/>    <attr name=\"Track\"                         xs:type=\"string\"                                                                           ");
				// Language and Locations are filter columns with the same operator setting.
				// BackfillCount accepts 1 to 150000 or -1 to -150000, and its description gives
				// the sign its meaning. The literal ends mid-word in the Filter_Level values list.
				txt.Append ("                  description=\"A comma separated list of phrases which will be used to determine what Tweets will be delivered on the stream.\"                                                 other:supportedoperators=\"=\"/>    <attr name=\"Language\"                      xs:type=\"string\"                                                                                             description=\"Setting this parameter to a comma-separated list of BCP 47 language identifiers corresponding to any of the languages listed on Twitter&apos;s advanced search page will only return Tweets that have been detected as being written in the specified languages. \"                          other:supportedoperators=\"=\"/>    <attr name=\"Locations\"                     xs:type=\"string\"                                                                                             description=\"A comma separated list of longitude,latitude pairs specifying a set of bounding boxes to filter Tweets by. Only geolocated Tweets falling within the requested bounding boxes will be included unlike the Search API, the location of the user field is not used to filter Tweets.\"         other:supportedoperators=\"=\"/>    <input name=\"BackfillCount\"                description=\"When reconnecting to a streaming endpoint, the count parameter may included to attempt to backfill missed messages which occurred during the disconnect period. The supplied value may be an integer from 1 to 150000 or from -1 to -150000. If a positive number is specified, the stream will transition to live values once the backfill has been delivered to the client. If a negative number is specified, the stream will disconnect once the backfill has been delivered to the client.\"        other:supportedoperators=\"=\"/>    <input name=\"Filter_Level\"                 description=\"Returned amount of tweets. The default value is none, which includes all available Tweets.\"        other:supportedoperators=\"=\" values=\"none,l");
				// Completes the Filter_Level values as none, low and medium, with none as the
				// default.
				txt.Append ("ow,medium\"    default=\"none\"/>");
				txt.Append ("      </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// twitterStatusStreaming handles GET. This script sets no _input.limit.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterStatusStreaming\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				// The trailing space here and the leading space in the next literal are whitespace
				// between the two closing tags.
				txt.Append ("  </mirorel:script> ");
				txt.Append (" </mirorel:script>");
				// Registered as TWEETSTREAM.RSD.
				providerScripts.Add ("TWEETSTREAM.RSD",	txt.ToString ());
				//-------------------------------------------------------------
				// Users
				txt = new System.Text.StringBuilder ();
				// Users looks up user records with one GET block. Many scripts point at it through
				// Users.ID, Users.Screen_Name and Users.Name.
				txt.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				txt.Append ("  <mirorel:info title=\"Users\" description=\"Query a list of users based on the SearchTerms, Id, or Screen_Name.\">");
				// ID is the key. Its description allows a comma-separated list of Ids in a WHERE
				// clause.
				txt.Append ("    <attr name=\"ID\"                    xs:type=\"string\"       readonly=\"true\"      key=\"true\"           columnsize=\"30\" desc=\"The Id of the user. A comma-separated list of user Ids may be used in the WHERE clause to get data about multiple users.\" />");
				// SearchTerms carries other:reflectvalue and other:appwizard.
				txt.Append ("     <attr name=\"SearchTerms\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     other:reflectvalue=\"true\"      desc=\"A SearchTerms to use while searching users. This can return up to 1000 results.\" other:appwizard=\"true\"/>  ");
				txt.Append ("    <attr name=\"Name\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The name of the user.\"/>");
				// Screen_Name is required and also accepts a comma-separated list, per its
				// description.
				txt.Append ("     <attr name=\"Screen_Name\"           xs:type=\"string\"       readonly=\"true\"      required=\"true\"      desc=\"The screen name of the user. A comma-separated list of screen names may be used in the WHERE clause to get data about multiple users.\" />");
				txt.Append ("     <attr name=\"Location\"              xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The location of the user.\"/>");
				txt.Append ("     <attr name=\"Profile_URL\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the user's profile.\"/>");
				txt.Append ("     <attr name=\"Profile_Image_URL\"     xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The URL for the image of the user.\"/>");
				txt.Append ("     <attr name=\"Protected\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"The privacy flag of the user. If true, then the user's account is private and only their approved followers can read their tweets or see extended information about them.\"/>");
				// The Lang description is split mid-word across this literal and the next.
				txt.Append ("     <attr name=\"Lang\"                  xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The ISO language code o");
				txt.Append ("f the user.\"/>");
				txt.Append ("     <attr name=\"Created_At\"            xs:type=\"datetime\"     readonly=\"true\"      required=\"false\"     desc=\"When the user account was created.\"/>");
				txt.Append ("     <attr name=\"Friends_Count\"         xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of people this user is following.\"/>");
				txt.Append ("     <attr name=\"Followers_Count\"       xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of followers the user has.\"/>");
				txt.Append ("     <attr name=\"Favourites_Count\"      xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of favorites the user has.\"/>");
				txt.Append ("     <attr name=\"Statuses_Count\"        xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of status updates or tweets the user has made.\"/>");
				txt.Append ("     <attr name=\"UTC_Offset\"            xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The Coordinated Universal Time offset for the user in seconds.\"/>");
				txt.Append ("     <attr name=\"Time_Zone\"             xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The time zone of the user.\"/>");
				txt.Append ("     <attr name=\"Notifications\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has notifications enabled.\"/>");
				txt.Append ("     <attr name=\"Geo_Enabled\"           xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has geo-enabled turned on in their profile.\"/>");
				txt.Append ("     <attr name=\"Verified\"              xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user account has been verified.\"/>");
				txt.Append ("     <attr name=\"Following\"             xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is following you.\"/>");
				// Contributors_Enabled is split after readonly, and the next literal supplies
				// required and desc.
				txt.Append ("     <attr name=\"Contributors_Enabled\"  xs:type=\"boolean\"      readonly=\"true\"    ");
				txt.Append ("  required=\"false\"     desc=\"Boolean indicating if contributors are enabled for the account. Typically used in multiuser accounts.\"/>");
				txt.Append ("     <attr name=\"Follow_Request_Sent\"   xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"If the user is a protected user, this column indicates if the authenticated user has sent a request to follow them.\"/>");
				txt.Append ("     <attr name=\"Listed_Count\"          xs:type=\"integer\"      readonly=\"true\"      required=\"false\"     desc=\"The number of public lists a user is listed in. -1 if unknown.\"/>");
				txt.Append ("     <attr name=\"Is_Translator\"         xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user contributes to translating Twitter in other languages.\"/>        ");
				// Description and Url follow the standard user columns.
				txt.Append ("<attr name=\"Description\"           xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The description of the user.\"/>");
				txt.Append ("    <attr name=\"Url\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"A URL to the user page on Twitter.\"/>");
				txt.Append ("    <attr name=\"Default_Profile\"       xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is using the default profile design/theme.\"/>");
				txt.Append ("    <attr name=\"Default_Profile_Image\" xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is using the default Twitter profile image.\"/>");
				// The Profile_ columns hold theme colours and image URLs as strings, with
				// Profile_Background_Tile as a boolean.
				txt.Append ("    <attr name=\"Profile_Background_Color\"                   xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Background color for the user's theme.\"/>");
				txt.Append ("    <attr name=\"Profile_Background_Image_Url\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"HTTP URL for the user's background image in their theme settings.\"/>");
				// The attribute name is split: desc here and = next join to desc=.
				txt.Append ("    <attr name=\"Profile_Background_Image_Url_Https\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc");
				txt.Append ("=\"HTTPS URL for the user's background image in their theme settings.\"/>");
				txt.Append ("    <attr name=\"Profile_Background_Tile\"                    xs:type=\"boolean\"      readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has used the Tile Background checkbox in their theme settings.\"/>");
				txt.Append ("    <attr name=\"Profile_Image_Url_Https\"                    xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"HTTPS URL for the user's profile image.\"/>");
				txt.Append ("    <attr name=\"Profile_Link_Color\"                         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Hexadecimal color code for the user's links.\"/>");
				txt.Append ("    <attr name=\"Profile_Sidebar_Border_Color\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The sidebar border color for the user.\"/>");
				txt.Append ("    <attr name=\"Profile_Sidebar_Fill_Color\"                 xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The sidebar fill color for the user.\"/>");
				txt.Append ("    <attr name=\"Profile_Text_Color\"                         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"The hexadecimal color code for text in the user's settings.\"/>");
				// Profile_Use_Background_Image and Show_All_Inline_Media are typed string.
				txt.Append ("    <attr name=\"Profile_Use_Background_Image\"               xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user is using the background image.\"/>");
				txt.Append ("    <attr name=\"Show_All_Inline_Media\"                      xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"Boolean indicating if the user has enabled viewing all in-line media (pictures, videos, etc).\"/>");
				// The NextPageToken description is split mid-word across this literal and the
				// next.
				txt.Append ("    <attr name=\"NextPageToken\"         xs:type=\"string\"       readonly=\"true\"      required=\"false\"     desc=\"An identifier to retrieve the next page of results. Specify only if an error occurs during the original request. Make sure any criteria specified in the original request are still specified whe");
				txt.Append ("n using the NextPageToken.\"/>");
				txt.Append ("     ");
				// User_ID is an input that accepts a comma-separated list. Its description caps a
				// request at 100 Ids.
				txt.Append ("<input name=\"User_ID\" description=\"The Id of the user to return results for. This can be used in the WHERE clause of an SQL statement as a comma-separated list. Only up to 100 user Ids can be submitted per request.\" other:appwizard=\"true\" />");
				// Min_ID and Max_ID follow, worded for users.
				txt.Append ("     <input name=\"Min_ID\" desc=\"Specifies the lowest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only users that are equal to or newer than the creation date of the specified Id will be returned. The Min_Id must be a valid number but does not need to be a valid user Id.\"/>");
				txt.Append ("    <input name=\"Max_ID\" desc=\"Specifies the highest Id to return results for. Ids are stored in increasing numerical order, so specifying this value means that only users that are equal to or older than the creation date of the specified Id will be returned. The Max_Id must be a valid number but does not need to be a valid user Id.\"/>");
				txt.Append ("  </mirorel:info>");
				txt.Append ("    <mirorel:script method=\"GET\">");
				// The XML comment ties the page size of 20 to searches with SearchTerms.
				txt.Append ("    <!-- 20 is the maximum number of results that will return per page when specifying the SearchTerms. -->");
				// _input.limit is 20.
				txt.Append ("    <mirorel:set attr=\"_input.limit\" value=\"20\"/>");
				// twitterUserLookup handles GET.
				txt.Append ("    <mirorel:set attr=\"operationname\" value=\"twitterUserLookup\"/>");
				txt.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				txt.Append ("      <mirorel:push item=\"out\"/>");
				txt.Append ("    </mirorel:call>");
				txt.Append ("  </mirorel:script>");
				txt.Append ("  </mirorel:script>");
				// Registered as USERS.RSD, the last table script before the procedure scripts.
				providerScripts.Add ("USERS.RSD",	txt.ToString ());
				
				//-------------------------------------------------------------
				// Stored Procedures
				System.Text.StringBuilder sp = null;
				// GeoSearch
				sp = new System.Text.StringBuilder ();
				// GeoSearch is the first procedure script. It declares input and output elements
				// instead of attr columns, and its body sits under the root with no method blocks.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("	<mirorel:info title=\"GeoSearch\" description=\"Run a geo-search against the Twitter service.\">");
				// Latitude and Longitude are inputs. Their descriptions give the accepted ranges
				// of -90 to 90 and -180 to 180.
				sp.Append ("		<input name=\"Latitude\" description=\"The latitude to search around. This parameter will be ignored unless it is inside the range -90.0 to 90.0 inclusive. (North is positive.) It will also be ignored if there is not a corresponding Longitude input.\" /> ");
				sp.Append ("		<input name=\"Longitude\" description=\"The longitude to search around. The valid ranges for longitude are -180.0 to 180.0 inclusive. (East is positive). This parameter will be ignored if it is outside that range, if it is not a number, if Geo_Enabled is disabled, or if there not a corresponding Latitude input. \" /> ");
				sp.Append ("		<input name=\"IP\" description=\"An IP address. Used when attempting to fix geo-location based off of the user.\" /> ");
				// Accuracy takes a radius in meters, or a string ending in ft for feet.
				sp.Append ("		<input name=\"Accuracy\" description=\"A hint on the region in which to search. If a number, then this is a radius in meters, but it can also take a string that is suffixed with ft to specify feet. If this is not passed in, then it is assumed to be 0m. \" /> ");
				sp.Append ("		<input name=\"ContainedWithin\" description=\"The place Id that you would like to restrict the search results to. Setting this value means only places within the given place Id will be found.\" /> ");
				// Granularity lists poi, neighborhood, city, admin and country.
				sp.Append ("		<input name=\"Granularity\" description=\"The minimal granularity of place types to return. Valid values are poi, neighborhood, city, admin, or country. If no granularity is provided for the request, neighborhood is assumed. Setting this to city, for example, will find places that have a type of city, admin, or country. \" /> ");
				sp.Append ("		<input name=\"MaxResults\" description=\"A hint as to the number of results to return. This does not guarantee that the number of results returned will equal MaxResults, but instead informs how many nearby results to return.\" /> ");
				// Query is free text, and its description asks for it to be URL encoded.
				sp.Append ("		<input name=\"Query\" description=\"Free-form text to match against while executing a geo-based query. This parameter is best suited for finding nearby locations by name. Note that the query must be URL encoded.\" /> ");
				// Eight outputs are declared, from Id to PlaceType. The body below maps a source
				// field onto each of them.
				sp.Append ("        <output name=\"Id\" desc=\"The place Id.\"/> ");
				sp.Append ("		<output name=\"Name\" desc=\"Name of the place.\"/> ");
				sp.Append ("		<output name=\"Country\" desc=\"The country name where the coordinates are located.\"/> ");
				sp.Append ("		<output name=\"CountryCode\" desc=\"The code for the country.\"/> ");
				sp.Append ("		<output name=\"FullName\" desc=\"Full name of the place.\"/> ");
				sp.Append ("		<output name=\"Latitude\" desc=\"The latitude of the place.\"/> ");
				sp.Append ("		<output name=\"Longitude\" desc=\"The longitude of the place.\"/> ");
				sp.Append ("		<output name=\"PlaceType\" desc=\"The type of place (city, neighborhood, etc.)\"/> ");
				sp.Append ("	</mirorel:info>");
				// Each check copies one input into a lower-case name when the input is present:
				// Latitude to lat, Longitude to long, MaxResults to max_results and
				// ContainedWithin to contained_within. IP, Accuracy, Granularity and Query are not
				// copied here.
				sp.Append ("	<mirorel:check attr=_input.Latitude>");
				sp.Append ("	  <mirorel:set attr=_input.lat value=[_input.Latitude] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("  <mirorel:check attr=_input.Longitude>");
				sp.Append ("	  <mirorel:set attr=_input.long value=[_input.Longitude] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("	<mirorel:check attr=_input.MaxResults>");
				sp.Append ("	  <mirorel:set attr=_input.max_results value=[_input.MaxResults] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("  <mirorel:check attr=_input.ContainedWithin>");
				sp.Append ("	  <mirorel:set attr=_input.contained_within value=[_input.ContainedWithin] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("  ");
				// The operation name is set at root level, after the input copies and before the
				// call.
				sp.Append ("	<mirorel:set attr=\"operationname\" value=\"twitterGeoSearch\"/>");
				// The call's output item is out. The elements nested in it build toOut from fields
				// of out.
				sp.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				// Each check sets a toOut field only when out carries the matching field, so a
				// field absent from out stays unset in toOut.
				sp.Append ("    <mirorel:check item=out attr=id>");
				sp.Append ("      <mirorel:set attr=\"toOut.ID\" value=[out.id]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=name>");
				sp.Append ("      <mirorel:set attr=\"toOut.Name\" value=[out.name]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// country maps to Country and country_code maps to CountryCode.
				sp.Append ("    <mirorel:check item=out attr=country>");
				sp.Append ("      <mirorel:set attr=\"toOut.Country\" value=[out.country]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=country_code>");
				sp.Append ("      <mirorel:set attr=\"toOut.CountryCode\" value=[out.country_code]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// full_name maps to FullName.
				sp.Append ("    <mirorel:check item=out attr=full_name>");
				sp.Append ("      <mirorel:set attr=\"toOut.FullName\" value=[out.full_name]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// lat and long map to Latitude and Longitude, the reverse of the input copies at
				// the top.
				sp.Append ("    <mirorel:check item=out attr=lat>");
				sp.Append ("      <mirorel:set attr=\"toOut.Latitude\" value=[out.lat]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=long>");
				sp.Append ("      <mirorel:set attr=\"toOut.Longitude\" value=[out.long]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// place_type maps to PlaceType, the last mapping before the push.
				sp.Append ("    <mirorel:check item=out attr=place_type>");
				sp.Append ("      <mirorel:set attr=\"toOut.PlaceType\" value=[out.place_type]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// The push names toOut and sits inside the call, after all the mappings.
				sp.Append ("		<mirorel:push item=\"toOut\" />");
				sp.Append ("	</mirorel:call>");
				// A single closing tag ends the script, since there is no inner method block.
				sp.Append ("</mirorel:script>");
				// Registered with the .MIROREL suffix. Lookup of "GeoSearch.mirorel" upper-cases
				// to GEOSEARCH.MIROREL and finds it.
				providerScripts.Add ("GEOSEARCH.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// GetOAuthAccessToken
				sp = new System.Text.StringBuilder ();
				// GetOAuthAccessToken turns the results of GetOAuthAuthorizationURL into an access
				// token and secret.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				// The description explains the APP and WEB modes and names the inputs WEB mode
				// needs.
				sp.Append ("	  <mirorel:info title=\"GetOAuthAccessToken\" description=\"Obtains the OAuth access token to be used for authentication with Twitter. If using a Windows application, set AuthMode to APP. If using a Web App, set AuthMode to WEB and specify the AuthToken, AuthKey, and Verifier returned by GetOAuthAuthorizationUrl.\">");
				// AuthMode defaults to APP.
				sp.Append ("    <input name=\"AuthMode\"  description=\"Enter either APP or WEB. The type of authentication mode to use. Set to APP to get authentication tokens via a Windows app (.exe). Set to WEB to get authentication tokens via a Web app.\" default=\"APP\"/>");
				// AuthToken, AuthKey and Verifier are described as required for WEB mode only.
				sp.Append ("	    <input name=\"AuthToken\" description=\"The authentication token returned by GetOAuthAuthorizationUrl. Required for only the Web AuthMode.\"/>");
				sp.Append ("    <input name=\"AuthKey\"   description=\"The AuthKey returned by GetOAuthAuthorizationUrl. Required for only the Web AuthMode.\"/>");
				sp.Append ("    <input name=\"Verifier\"  description=\"The verifier token returned by Twitter after using the URL obtained with GetOAuthAuthorizationURL. Required for only the Web AuthMode.\"/>");
				// State is passed along with the callback, per its description.
				sp.Append ("    <input name=\"State\"              desc=\"Any value that you wish to be sent with the callback.\"/>");
				sp.Append ("    ");
				// Three outputs are declared. The body fills all three.
				sp.Append ("    <output name=\"OAuthAccessToken\"       description=\"The OAuth access token.\"/>");
				sp.Append ("    <output name=\"OAuthAccessTokenSecret\" description=\"The OAuth access token secret.\"/>");
				// This description is quoted with single quotes, which XML accepts for attribute
				// values.
				sp.Append ("    <output name=\"ExpiresIn\"              description='The remaining lifetime on the access token. A -1 denotes that it will not expire.'/>");
				sp.Append ("  </mirorel:info>");
				// The operation name twitterAuth is set before the call.
				sp.Append ("	  <mirorel:set attr=\"operationname\" value=\"twitterAuth\"/>");
				// This call uses twitteradoGetAccessToken, not the twitteradoOperation used
				// elsewhere.
				sp.Append ("    <mirorel:call op=\"twitteradoGetAccessToken\" output=\"out\">");
				// The def('') filter supplies an empty string when out has no secret_key, so
				// oauthaccesstokensecret is set to a value either way.
				sp.Append ("    <mirorel:set attr=\"toout.oauthaccesstokensecret\" value=\"[out.secret_key | def('')]\"/>");
				// access_token maps to oauthaccesstoken with the same empty-string fallback.
				sp.Append ("    <mirorel:set attr=\"toout.oauthaccesstoken\" value=\"[out.access_token | def('')]\"/>");
				// expiresin is the fixed value -1, which the output's description reads as not
				// expiring. It does not come from out.
				sp.Append ("    <mirorel:set attr=\"toout.expiresin\" value=\"-1\"/>");
				// The push inside the call emits toout.
				sp.Append ("    <mirorel:push item=\"toout\"/>");
				sp.Append ("  </mirorel:call>");
				sp.Append ("  </mirorel:script>");
				// Registered as GETOAUTHACCESSTOKEN.MIROREL.
				providerScripts.Add ("GETOAUTHACCESSTOKEN.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// GetOAuthAuthorizationURL
				sp = new System.Text.StringBuilder ();
				// GetOAuthAuthorizationURL produces the URL, AuthToken and AuthKey that
				// GetOAuthAccessToken takes as inputs in WEB mode.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("	  <mirorel:info title=\"GetOAuthAuthorizationURL\" description=\"Gets the authorization URL, AuthToken, and AuthKey from Twitter. Navigate to the authorization URL in an Internet browser. This will return a verifier token that you will need to use as input along with the AuthToken for the GetOAuthAccessToken stored procedure.\">");
				// CallbackURL is the address the service returns to after authorization.
				sp.Append ("		    <input name=\"CallbackURL\" desc=\"The URL that Twitter will return to after the user has authorized your app.\"/>");
				sp.Append ("    <input name=\"State\"              desc=\"Any value that you wish to be sent with the callback.\"/>");
				sp.Append ("    ");
				// URL, AuthToken and AuthKey are the three declared outputs.
				sp.Append ("    <output name=\"URL\" desc=\"The URL to be entered into a Web browser to obtain the verifier token and authorize your Twitter app with.\"/>");
				sp.Append ("    <output name=\"AuthToken\" desc=\"A token used as input for the GetOAuthAccessToken stored procedure to verify the request and obtain the OAuth access token.\"/>");
				sp.Append ("    <output name=\"AuthKey\" desc=\"A key used as input for the GetOAuthAccessToken stored procedure to verify the request and obtain the OAuth access token.\"/>");
				sp.Append ("  </mirorel:info>");
				// twitterGetUserAuthorizationURL is set before the call.
				sp.Append ("		  <mirorel:set attr=\"operationname\" value=\"twitterGetUserAuthorizationURL\"/>");
				sp.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				// token maps to authtoken, with an empty-string fallback.
				sp.Append ("    <mirorel:set attr=\"toout.authtoken\" value=\"[out.token | def('')]\"/>");
				// secret_key maps to authkey. GetOAuthAccessToken reads a field of the same name
				// into its token secret.
				sp.Append ("    <mirorel:set attr=\"toout.authkey\" value=\"[out.secret_key | def('')]\"/>");
				// url maps to url with the same fallback.
				sp.Append ("    <mirorel:set attr=\"toout.url\" value=\"[out.url | def('')]\"/>");
				sp.Append ("    <mirorel:push item=\"toout\"/>");
				sp.Append ("  </mirorel:call>");
				sp.Append ("  </mirorel:script>");
				// Registered as GETOAUTHAUTHORIZATIONURL.MIROREL.
				providerScripts.Add ("GETOAUTHAUTHORIZATIONURL.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// GetRemainingRequests
				sp = new System.Text.StringBuilder ();
				// GetRemainingRequests reports rate-limit figures for the resources requested.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("	  <mirorel:info title=\"GetRemainingRequests\" description=\"Returns the number of remaining requests that can be made to Twitter and how long until the request limit is reset.\">");
				// Resources takes a comma-separated list; its description gives
				// search,users,statuses as an example.
				sp.Append ("    <input name=\"Resources\" desc=\"A comma-separated list of the resources you want to request rate limit information about. For example: search,users,statuses\" />  ");
				sp.Append ("    <output name=\"Remaining_Requests\" desc=\"The number of remaining API requests.\"/> ");
				sp.Append ("		    <output name=\"Reset_Time\" desc=\"When your available API requests will reset.\"/>");
				// Reset_Time_Seconds is described as a count of seconds since 1/1/1970.
				sp.Append ("	  <output name=\"Reset_Time_Seconds\" desc=\"The time in seconds since 1/1/1970 when your remaining API requests will be reset.\"/> ");
				// Limit's description speaks of a 15-minute window.
				sp.Append ("			  <output name=\"Limit\" desc=\"Your limit of total API requests per window. At the moment, each window is 15 minutes.\"/>");
				sp.Append ("    <output name=\"Api_Request\" desc=\"The API request the rate limit information returned goes with.\"/> ");
				sp.Append ("		  </mirorel:info>");
				// twitterRateLimitStatus is set before the call.
				sp.Append ("		<mirorel:set attr=\"operationname\" value=\"twitterRateLimitStatus\"/>");
				sp.Append ("    <mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				// Five fields are copied from out to toout, each with an empty-string fallback.
				sp.Append ("    <mirorel:set attr=\"toout.remaining_requests\" value=\"[out.remaining_requests | def('')]\"/>");
				sp.Append ("    <mirorel:set attr=\"toout.reset_time\" value=\"[out.reset_time | def('')]\"/>");
				sp.Append ("    <mirorel:set attr=\"toout.limit\" value=\"[out.limit | def('')]\"/>");
				sp.Append ("    <mirorel:set attr=\"toout.reset_time_seconds\" value=\"[out.reset_time_seconds | def('')]\"/>");
				// api_request is the last mapping before the push.
				sp.Append ("    <mirorel:set attr=\"toout.api_request\" value=\"[out.api_request | def('')]\"/>");
				sp.Append ("    <mirorel:push item=\"toout\"/>");
				sp.Append ("  </mirorel:call>");
				sp.Append ("  </mirorel:script>");
				// Registered as GETREMAININGREQUESTS.MIROREL.
				providerScripts.Add ("GETREMAININGREQUESTS.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// ReverseGeoSearch
				sp = new System.Text.StringBuilder ();
				// ReverseGeoSearch has the same shape as GeoSearch: inputs, eight outputs and a
				// body that maps out into toOut.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("	<mirorel:info title=\"ReverseGeoSearch\" description=\"Reverse-searches a place based on the specified latitude and longitude.\">");
				// Accuracy and Granularity are worded as in GeoSearch.
				sp.Append ("		<input name=\"Accuracy\" description=\"A hint on the region in which to search. If a number, then this is a radius in meters, but it can also take a string that is suffixed with ft to specify feet. If this is not passed in, then it is assumed to be 0m. \" /> ");
				sp.Append ("		<input name=\"Granularity\" description=\"This is the minimal granularity of place types to return. Valid values are poi, neighborhood, city, admin, or country. If no granularity is provided for the request, neighborhood is assumed. Setting this to city, for example, will find places that have a type of city, admin, or country. \" /> ");
				// Latitude and Longitude carry the same range notes as in GeoSearch.
				sp.Append ("		<input name=\"Latitude\" description=\"The latitude to search around. This parameter will be ignored unless it is inside the range -90.0 to 90.0 inclusive. (North is positive.) It will also be ignored if there is not a corresponding Longitude input.\" /> ");
				sp.Append ("		<input name=\"Longitude\" description=\"The longitude to search around. The valid ranges for longitude are -180.0 to  180.0 inclusive. (East is positive.) This parameter will be ignored if it is outside that range, if it is not a number, if Geo_Enabled is disabled, or if there not a corresponding Latitude input.\" /> ");
				sp.Append ("		<input name=\"MaxResults\" description=\"A hint as to the number of results to return. This does not guarantee that the number of results returned will equal MaxResults, but instead informs how many nearby results to return.\" /> ");
				sp.Append ("    ");
				// The outputs match those of GeoSearch.
				sp.Append ("		<output name=\"Id\" desc=\"The place Id.\"/> ");
				sp.Append ("		<output name=\"Name\" desc=\"Name of the place.\"/> ");
				sp.Append ("		<output name=\"Country\" desc=\"The country name where the coordinates are located.\"/> ");
				sp.Append ("		<output name=\"CountryCode\" desc=\"The code of the country.\"/> ");
				sp.Append ("		<output name=\"FullName\" desc=\"Full name of the place.\"/> ");
				sp.Append ("		<output name=\"Latitude\" desc=\"The latitude of the place.\"/> ");
				sp.Append ("		<output name=\"Longitude\" desc=\"The longitude of the place.\"/> ");
				sp.Append ("		<output name=\"PlaceType\" desc=\"The type of place (i.e., city, neighborhood, etc.)\"/> ");
				sp.Append ("	</mirorel:info>");
				sp.Append ("	");
				// The checks copy Latitude to lat, Longitude to long, PlaceType to place_type,
				// FullName to full_name and MaxResults to max_results when each is present.
				sp.Append ("	<mirorel:check attr=_input.Latitude>");
				sp.Append ("	  <mirorel:set attr=_input.lat value=[_input.Latitude] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("  <mirorel:check attr=_input.Longitude>");
				sp.Append ("	  <mirorel:set attr=_input.long value=[_input.Longitude] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("	");
				sp.Append ("	<mirorel:check attr=_input.PlaceType>");
				sp.Append ("	  <mirorel:set attr=_input.place_type value=[_input.PlaceType] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("	");
				sp.Append ("	<mirorel:check attr=_input.FullName>");
				sp.Append ("	  <mirorel:set attr=_input.full_name value=[_input.FullName] />");
				sp.Append ("	</mirorel:check>");
				sp.Append ("	");
				sp.Append ("	<mirorel:check attr=_input.MaxResults>");
				sp.Append ("	  <mirorel:set attr=_input.max_results value=[_input.MaxResults] />");
				sp.Append ("	</mirorel:check>");
				// twitterGeoReverseGeocode is set before the call.
				sp.Append ("  <mirorel:set attr=\"operationname\" value=\"twitterGeoReverseGeocode\"/>");
				// The call body maps out into toOut in the same way as GeoSearch.
				sp.Append ("	<mirorel:call op=\"twitteradoOperation\" output=\"out\">");
				// The id check leads the eight conditional mappings.
				sp.Append ("	    <mirorel:check item=out attr=id>");
				sp.Append ("      <mirorel:set attr=\"toOut.ID\" value=[out.id]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=name>");
				sp.Append ("      <mirorel:set attr=\"toOut.Name\" value=[out.name]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=country>");
				sp.Append ("      <mirorel:set attr=\"toOut.Country\" value=[out.country]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=country_code>");
				sp.Append ("      <mirorel:set attr=\"toOut.CountryCode\" value=[out.country_code]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=full_name>");
				sp.Append ("      <mirorel:set attr=\"toOut.FullName\" value=[out.full_name]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// lat and long map back to Latitude and Longitude.
				sp.Append ("    <mirorel:check item=out attr=lat>");
				sp.Append ("      <mirorel:set attr=\"toOut.Latitude\" value=[out.lat]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=long>");
				sp.Append ("      <mirorel:set attr=\"toOut.Longitude\" value=[out.long]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				sp.Append ("    <mirorel:check item=out attr=place_type>");
				sp.Append ("      <mirorel:set attr=\"toOut.PlaceType\" value=[out.place_type]/>");
				sp.Append ("    </mirorel:check>");
				sp.Append ("    ");
				// The push emits toOut from inside the call.
				sp.Append ("		<mirorel:push item=\"toOut\" />");
				sp.Append ("	</mirorel:call>");
				sp.Append ("</mirorel:script>");
				// Registered as REVERSEGEOSEARCH.MIROREL.
				providerScripts.Add ("REVERSEGEOSEARCH.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// UploadMedia
				sp = new System.Text.StringBuilder ();
				// UploadMedia takes numbered media file paths and returns numbered media Ids.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("	<mirorel:info title=\"UploadMedia\"   description=\"Uploads an image or video.\">");
				// MediaFilePath# is the one input and is marked required.
				sp.Append ("		<input   name=\"MediaFilePath#\"      description=\"Media file path to associate with the Tweet. You can include up to 4 photos or 1 animated GIF or 1 video in a Tweet.\"             required=\"true\"                                      />");
				sp.Append ("				");
				// MediaId# is the one output.
				sp.Append ("		<output name=\"MediaId#\"             description=\"The Ids of the media uploaded.\"                                                         />");
				sp.Append ("		</mirorel:info>");
				// The attribute set here is spelled operationName, with a capital N.
				sp.Append ("    <mirorel:set attr=\"operationName\"         value=\"UploadMedia\" />");
				// This call names its item with out="toout", and the push inside it emits toout.
				sp.Append ("  <mirorel:call op=\"twitteradoOperation\" out=\"toout\">");
				sp.Append ("    <mirorel:push item=\"toout\" />");
				sp.Append ("  </mirorel:call>");
				sp.Append ("</mirorel:script>");
				// Registered as UPLOADMEDIA.MIROREL.
				providerScripts.Add ("UPLOADMEDIA.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// SYS_ACTIVATELICENSE
				sp = new System.Text.StringBuilder ();
				// SYS_ACTIVATELICENSE is marked other:ishidden and has an empty description.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("  <mirorel:info title=\"SYS_ACTIVATELICENSE\" description=\"\" other:ishidden=\"true\">");
				// ProductKey and FileLocation are both required.
				sp.Append ("    <input name=\"ProductKey\"   required =\"true\"     desc=\"The product key to be activated.\"/>");
				sp.Append ("    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>");
				sp.Append ("  </mirorel:info>");
				// The body is a single push carrying op="coreInstallLicense".
				// SYS_INSTALLTRIALLICENSE pushes the same op with different inputs.
				sp.Append ("  <mirorel:push op=\"coreInstallLicense\"/>");
				sp.Append ("</mirorel:script>");
				// Registered as SYS_ACTIVATELICENSE.MIROREL.
				providerScripts.Add ("SYS_ACTIVATELICENSE.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// SYS_CLEARMETADATACACHE
				sp = new System.Text.StringBuilder ();
				// SYS_CLEARMETADATACACHE is hidden like the licence procedures.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("  <mirorel:info title=\"SYS_CLEARMETADATACACHE\" description=\"\" other:ishidden=\"true\">");
				// CacheType lists All, Tables, Views, TableColumns, Procedures and
				// ProcedureParameters.
				sp.Append ("    <input name=\"CacheType\" desc=\"The cache type.\" values=\"All,Tables,Views,TableColumns,Procedures,ProcedureParameters\" />");
				// Name names the table or procedure the clear applies to.
				sp.Append ("    <input name=\"Name\" desc=\"The table or procedure name.\"/>");
				sp.Append ("  </mirorel:info>");
				// The body is a single push with op="coreClearMetadataCache".
				sp.Append ("  <mirorel:push op=\"coreClearMetadataCache\"/>");
				sp.Append ("</mirorel:script>");
				// Registered as SYS_CLEARMETADATACACHE.MIROREL.
				providerScripts.Add ("SYS_CLEARMETADATACACHE.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// SYS_INSTALLTRIALLICENSE
				sp = new System.Text.StringBuilder ();
				// SYS_INSTALLTRIALLICENSE is hidden and takes Name, Email and FileLocation.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("  <mirorel:info title=\"SYS_INSTALLTRIALLICENSE\" description=\"\" other:ishidden=\"true\">");
				// All three inputs are marked required.
				sp.Append ("    <input name=\"Name\"         required =\"true\"     desc=\"The user name.\"/>");
				sp.Append ("    <input name=\"Email\"        required =\"true\"     desc=\"The user email address.\"/>");
				sp.Append ("    <input name=\"FileLocation\" required =\"true\"     desc=\"The location to store the license file.\"/>");
				sp.Append ("  </mirorel:info>");
				// The same coreInstallLicense push as SYS_ACTIVATELICENSE.
				sp.Append ("  <mirorel:push op=\"coreInstallLicense\"/>");
				sp.Append ("</mirorel:script>");
				// Registered as SYS_INSTALLTRIALLICENSE.MIROREL.
				providerScripts.Add ("SYS_INSTALLTRIALLICENSE.MIROREL",	sp.ToString ());
				//-------------------------------------------------------------
				// SYS_EXTENSIONCOLUMNS
				sp = new System.Text.StringBuilder ();
				// Built with the procedure builder but registered with the .RSD suffix. It is
				// marked other:isinternal.
				sp.Append ("<mirorel:script xmlns:mirorel=\"http://www.melmetro.com/ns/rsbscript/2\">");
				sp.Append ("  <mirorel:info title=\"sys_extensionColumns\" description=\"A list of extension columns\" other:isinternal=\"true\">");
				// NextPageToken is declared with a columnsize of 255 and
				// other:extension="api_call".
				sp.Append ("    <attr name=\"NextPageToken\" xs:type=\"string\" columnsize=\"255\" description=\"The token of the next page data.\" other:extension=\"api_call\" />");
				// The info block and the root close in one fragment.
				sp.Append ("  </mirorel:info></mirorel:script>");
				// Registered as SYS_EXTENSIONCOLUMNS.RSD, the last entry this constructor adds.
				providerScripts.Add ("SYS_EXTENSIONCOLUMNS.RSD",	sp.ToString ());
				//-------------------------------------------------------------
			}
		}
		/// <summary>
		/// Returns null for a null or empty name and for a name that is not registered, so callers
		/// must check for null. The name is upper-cased with the invariant culture, so "tweets.rsd"
		/// becomes "TWEETS.RSD" and matches. A name without its suffix, such as "Tweets", becomes
		/// "TWEETS" and misses.
		/// </summary>
		public string Lookup(string/*!*/ sTableName) {
			  // rc stays null unless a match is found below, which gives the null result for every
			  // miss.
			  string rc = null;
			  // The guard is what turns null or "" into a null result rather than an exception
			  // from ToUpperInvariant.
			  if (!string.IsNullOrEmpty (sTableName)) {
				  // The case is folded here, once, before both the containment test and the fetch.
				  string T = sTableName.ToUpperInvariant ();
				  // Tests containment before fetching, so Get is reached only with a key the table
				  // holds.
				  if (this.scripts.ContainsKey (T)) rc = this.scripts.Get (T);
			  }
			  // Either the stored script text or null.
			  return rc;
		}
		/// <summary>
		/// True when Lookup returns text. A null or empty name therefore gives false. Every stored
		/// value comes from StringBuilder.ToString, which does not return null, so a non-null
		/// result means the name is registered.
		/// </summary>
		public bool Contains(string /*!*/sName) {
			// Delegating to Lookup keeps the case folding and the null handling in one place.
			bool ret = (Lookup (sName) != null);
			return ret;
		}
		/// <summary>
		/// Returns the registered names as they are stored, for example "TWEETS.RSD", by walking a
		/// cursor over the table.
		/// </summary>
		public string[] GetKeys() {	
			// The cursor is taken from the same table that sizes the array on the next line.
			Cursor					t = this.scripts.GetCursor();
			// The array is sized from Count up front, and the loop fills it one slot per cursor
			// step.
			string[]				ret = new string[this.scripts.Count()];
			int						i = 0;
			while( t.MoveNext() )  ret[i++] = (string)t.GetCurrent();
			// The array holds the keys in the order the cursor yielded them.
			return ret;			  
		}
		/// <summary>
		/// Shorthand for the "Twitter" provider, which ToUpper turns into "TWITTER", the key the
		/// static constructor registered.
		/// </summary>
		public static SchemaCatalog Instance() {return Instance ("Twitter");}
		/// <summary>
		/// Returns a new catalog on each call. When the upper-cased name is a registered provider,
		/// the catalog reads that provider's table. Otherwise it keeps the empty table from the
		/// field initializer, so Lookup returns null for every name. A null providerName throws
		/// NullReferenceException at the ToUpper call.
		/// </summary>
		public static SchemaCatalog Instance(string providerName) {
			// Upper-casing here matches the upper-cased key used at registration, so "twitter" and
			// "Twitter" both give "TWITTER".
			string		key = providerName.ToUpper();
			// Calling Instance triggers the static constructor first, so providers is filled
			// before it is read here.
			SchemaCatalog	ret = new SchemaCatalog();
			// Swaps in the provider's script table. When the key is missing, scripts is left as
			// its initial empty table instead of null, so the instance methods never dereference
			// null.
			if (providers.ContainsKey (key))	ret.scripts = providers.Get (key);
			return ret;
		}
		/// <summary>
		/// Starts as an empty table in every new catalog, so an unknown provider still yields a
		/// usable catalog. Instance replaces it when the provider is found.
		/// </summary>
		private IndexTable<string, string>	scripts = new IndexTable<string, string>();
		/// <summary>
		/// Shared by all catalogs. It stays null until the static constructor assigns it, and that
		/// constructor completes before any member that reads it can run.
		/// </summary>
		private static		IndexTable<string, IndexTable<string, string>> providers = null;
	}
	// class 
} // namespace 
