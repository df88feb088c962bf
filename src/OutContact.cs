/*
 * Mirrors the default Outlook contacts folder into an in-memory DataTable and reconciles contacts
 * received from a server against it. The constructor opens the folder through a Redemption session
 * and loads every IPM.Contact item into the table in one pass over a MAPI table. GetOLContacts and
 * GetContactIdList answer queries from that snapshot by setting a filter on the table's
 * DefaultView. SynchContact takes one server contact, matches it to an Outlook item by CRM
 * ContactID or EntryID, and then skips it, stamps sync dates, updates the ID property, or writes
 * every field, creating the item when allowed. All queries share one DefaultView, so each call
 * replaces the filter left by the previous one.
 */
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Utilities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;

namespace CrmSynchAddIn
{
    internal class OutContact
    {
        /// <summary>
        /// Joined with a method name to form the source label of each log entry, e.g.
        /// "OutContact.SynchContact".
        /// </summary>
        private const string Class = "OutContact.";
        private readonly Logger _logger;

        // let's cache these
        private int _prCrmLastSynchDate;
        /// <summary>
        /// These tags are MAPI named-property IDs with the property type ORed in, set by
        /// GetMapiTable. SetLastUpdated resolves the two date tags from a message only while they
        /// are still zero.
        /// </summary>
        private int _prCrmLastModified;
        private int _prCrmContactId;
        private int _prEmail1Address;
        private int _prEmail1AddressType;
        private int _prEmail1Display;
        private int _prEmail1EntryId;

        /// <summary>
        /// ContactIDs found on more than one Outlook item during the last load, each listed once;
        /// cleared at the start of every load.
        /// </summary>
        private readonly List<int> _dupeList = new List<int>();

        /// <summary>
        /// Snapshot loaded once in the constructor. Afterwards it changes only through
        /// UpdateRecordId and SetRecordLastSynchDate; items edited or created in Outlook later are
        /// not reloaded.
        /// </summary>
        private readonly DataTable _contactsTable;
        
        /// <summary>
        /// Order matters here: Folder must be assigned before LoadContactsToTable runs, because
        /// GetMapiTable reads the folder's items and named-property IDs.
        /// </summary>
        public OutContact()
        {
            _logger = Logger.GetInstance();
            var rs = Utils.GetRdoSession();
            Folder = rs.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts);
            _contactsTable = LoadContactsToTable();
        }

        /// <summary>
        /// Default contacts folder of the Redemption session; new contacts are added here, and its
        /// StoreID is used when messages are reopened by EntryID.
        /// </summary>
        internal Redemption.RDOFolder Folder { get; private set; }

        /// <summary>
        /// With init set, returns every row of the snapshot; otherwise only the rows that
        /// GetModifiedContacts selects for lastUpdate. Both paths leave their filter on the shared
        /// DefaultView.
        /// </summary>
        internal List<Contact> GetOLContacts(DateTime lastUpdate, bool init)
        {
            if (init)
                _logger.Verbose(Class + "GetOLContacts", "getting Init collection");
            else
                _logger.Verbose(Class + "GetOLContacts", "filtering on LastUpdate = " + lastUpdate);
            try
            {
                // The helpers catch their own exceptions and return partial lists, so this catch
                // only sees failures outside them.
                return init ? GetAllContacts(_contactsTable) : GetModifiedContacts(_contactsTable, lastUpdate);
            
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetOLContacts", ex.ToString());
            }
            // Reached only after an exception, so callers must handle a null list as well as an
            // empty one.
            return null;
        }

        /// <summary>
        /// Returns the distinct non-zero ContactIDs of normal-sensitivity contacts as strings. On
        /// error it returns whatever was collected before the failure.
        /// </summary>
        internal List<string> GetContactIdList()
        {
            var rVal = new List<string>();
            try
            {
                var dView = _contactsTable.DefaultView;
                // Replaces any filter left on the shared view by an earlier query.
                dView.RowFilter = "[ContactID]<>0 AND [Sensitivity]=0";
                _logger.Verbose(Class + "GetContactIdList", "found {0} records", dView.Count);

                for (var i = 0; i < dView.Count; i++)
                {
                    var drv = dView[i];
                    var contactId = Convert.ToInt32(drv["ContactID"]);
                    if (contactId == 0) continue;
                    // Several Outlook items can carry the same ContactID; e.g. rows with IDs 5, 5
                    // and 7 yield ["5", "7"].
                    if (rVal.Contains(Convert.ToString(contactId))) continue;
                    rVal.Add(Convert.ToString(contactId));
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetContactIdList", ex.ToString());
            }
            return rVal;
        }

        /// <summary>
        /// Resolves the property tags the table needs and builds a MAPITable over the folder items
        /// with a fixed column list. Returns null when the folder has no items.
        /// </summary>
        private Redemption.MAPITable GetMapiTable()
        {
            // GetIDsFromNames returns the tag for a named property; ORing in the PT_* type asks
            // the table for a typed value. The three CRM tags are stored in fields for later use
            // by SetLastUpdated.
            _prCrmContactId = (Folder.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.ContactID") | Utils.PT_TYPELIST.PT_LONG);
            _prCrmLastSynchDate = (Folder.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.LastSynchDate") | Utils.PT_TYPELIST.PT_SYSTIME);
            _prCrmLastModified = (Folder.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.LastModified") | Utils.PT_TYPELIST.PT_SYSTIME);
            const string fGuid = "{00062004-0000-0000-C000-000000000046}";
            var prBusinessAddress = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_Street) | Utils.PT_TYPELIST.PT_TSTRING);
            var prBusinessCity = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_City) | Utils.PT_TYPELIST.PT_TSTRING);
            var prBusinessState = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_State) | Utils.PT_TYPELIST.PT_TSTRING);
            var prBusinessZip = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_Zip) | Utils.PT_TYPELIST.PT_TSTRING);
            var prBusinessCountry = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_Country) | Utils.PT_TYPELIST.PT_TSTRING);
            var prWebPage = (Folder.GetIDsFromNames(fGuid, Globals.PR_Contact_WebPage) | Utils.PT_TYPELIST.PT_TSTRING);
            // Resolved only on the first call; later calls reuse the cached tag.
            if (_prEmail1Address == 0)
                _prEmail1Address = (Folder.GetIDsFromNames("{00062004-0000-0000-C000-000000000046}", Globals.PR_Contact_EmailAddress1) | Utils.PT_TYPELIST.PT_TSTRING);

            // Get the Items collection in the Contacts folder.
            var items = Folder.Items;

            // The tags above are resolved even when this early return is taken, so the CRM tag
            // fields are set either way.
            if (items == null || items.Count == 0)
            {
                _logger.Info(Class + "GetMapiTable", "no items in this folder");
                return null;
            }

            // Get the MAPITable object for the Rows collection
            var table = items.MAPITable;
            // LoadContactsToTable reads these columns by position: 0 long-term EntryID, 1 EntryID,
            // 2 prefix through 16 company, 17 body, 18 modification time, 19 sensitivity, 20
            // ContactID, 21 subject, 22 last synch date, 23 web page, 24 message class, 25 CRM
            // last modified. Reordering or inserting a column here shifts every index there.
            table.Columns = new object[]
                               {
                                   Globals.PR_LONGTERM_ENTRYID_FROM_TABLE,
                                   Utils.PR_ENTRYID,
                                   Utils.PR_DISPLAY_NAME_PREFIX,
                                   Utils.PR_GIVEN_NAME,
                                   Utils.PR_SURNAME,
                                   prBusinessAddress,
                                   prBusinessCity,
                                   prBusinessState,
                                   prBusinessZip,
                                   prBusinessCountry,
                                   Globals.PR_TITLE,
                                   Utils.PR_BUSINESS_TELEPHONE_NUMBER,
                                   Utils.PR_HOME_TELEPHONE_NUMBER,
                                   Utils.PR_MOBILE_TELEPHONE_NUMBER,
                                   Utils.PR_BUSINESS_FAX_NUMBER,
                                   _prEmail1Address,
                                   Utils.PR_COMPANY_NAME,
                                   Utils.PR_BODY,
                                   Utils.PR_LAST_MODIFICATION_TIME,
                                   Utils.PR_SENSITIVITY,
                                   _prCrmContactId,
                                   Utils.PR_SUBJECT,
                                   _prCrmLastSynchDate,
                                   prWebPage,
                                   Utils.PR_MESSAGE_CLASS,
                                   _prCrmLastModified
                               };
            return table;
        }

        /// <summary>
        /// Converts every row of the snapshot into a Contact, with no sensitivity or date filter.
        /// An exception part way through stops the loop and returns the contacts built so far.
        /// </summary>
        private List<Contact> GetAllContacts(DataTable tbl)
        {
            var wsContactList = new List<Contact>();
            try
            {
                var dView = tbl.DefaultView;
                // The DefaultView is shared: a filter left by an earlier call is cleared first.
                dView.RowFilter = "";
                _logger.Verbose(Class + "GetAllContacts", "found {0} records", dView.Count);
                for (var i = 0; i < dView.Count; i++)
                {
                    var drv = dView[i];
                    
                    var wsContact = LoadContactFromDrv(drv);
                    if (wsContact != null)
                    {
                        wsContactList.Add(wsContact);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetAllContacts", ex.ToString());
            }
            return wsContactList;
        }

        /// <summary>
        /// Builds Contacts from the rows selected by the filter below, preserving DefaultView
        /// order. The filter is left on the shared view when the method returns.
        /// </summary>
        private List<Contact> GetModifiedContacts(DataTable tbl, DateTime lastUpdate)
        {
            
            var wsContactList = new List<Contact>();
            try
            {
                // A row is reported only if it is not private, changed after lastUpdate, and
                // changed after the add-in last stamped it. Edits written by SetLastUpdated move
                // ServerLastModified forward, so they are not sent back to the server. The date is
                // a #date# literal in the invariant culture, which the DataView expression parses
                // the same way on any locale.
                var filter = "[Sensitivity]=0 AND [LastModified]>#" + Convert.ToString(lastUpdate, CultureInfo.InvariantCulture) + "# AND [LastModified]>[ServerLastModified]";
                var dView = tbl.DefaultView;
                dView.RowFilter = filter;
                _logger.Verbose(Class + "GetModifiedContacts", "found {0} records filtering on {1}", dView.Count, filter);

                for (var i = 0; i < dView.Count; i++)
                {
                    var drv = dView[i];

                    var wsContact = LoadContactFromDrv(drv);
                    if (wsContact != null)
                    {
                        wsContactList.Add(wsContact);
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetModifiedContacts", ex.ToString());
            }
            return wsContactList;
        }

        /// <summary>
        /// Looks up the snapshot row for a server ContactID and converts it. When several Outlook
        /// items share the ID, the first row of the view is used. Returns null on no match or on
        /// error.
        /// </summary>
        private Contact GetContactByContactId(DataTable tbl, int contactId)
        {
            try
            {
                // This filter stays on the shared DefaultView until the next query sets its own.
                tbl.DefaultView.RowFilter = "[ContactID]=" + contactId;
                if (tbl.DefaultView.Count > 0)
                    return LoadContactFromDrv(tbl.DefaultView[0]);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetContactByContactID", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Writes the server ContactID into the snapshot row whose EntryID matches. It uses Select
        /// rather than DefaultView, so the current view filter is left untouched. Nothing changes
        /// when no row matches.
        /// </summary>
        private void UpdateRecordId(DataTable tbl, string entryId, int serverId)
        {
            try
            {
                var drv = tbl.Select("[EntryID]='" + entryId + "'");
                if (drv.Length == 0) return;
                drv[0]["ContactID"] = serverId;
                // Commits the edit so the row's state returns to Unchanged.
                tbl.AcceptChanges();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "UpdateRecordID", ex.ToString());
            }
        }

        /// <summary>
        /// Copies the new LastSynchDate into the snapshot so later SynchContact calls in the same
        /// run compare against it. Only the first row with that ContactID is updated.
        /// </summary>
        private void SetRecordLastSynchDate(DataTable tbl, int contactId, DateTime lastUpdated)
        {
            try
            {
                var drv = tbl.Select("[ContactID]=" + contactId);
                if (drv.Length == 0) return;
                drv[0]["LastSynchDate"] = lastUpdated;
                tbl.AcceptChanges();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetRecordLastSynchDate", ex.ToString());
            }
        }

        /// <summary>
        /// Clears the three CRM sync properties from every Outlook item that the snapshot shows
        /// with a non-zero ContactID, saving each message. Rows without an EntryID and messages
        /// that cannot be opened are skipped.
        /// </summary>
        internal void ClearAllContactIDs()
        {
            try
            {
                var dView = _contactsTable.DefaultView;
                // Replaces the filter on the shared view; the loop below walks that filtered view.
                dView.RowFilter = "[ContactID] <>0";
                if (dView.Count.Equals(0)) return;

                _logger.Info(Class + "ClearAllContactIDs", string.Format("clearing sync props from {0} contacts", dView.Count));
                var rs = Utils.GetRdoSession();

                for (var i = 0; i < dView.Count; i++)
                {
                    var drv = dView[i];
                    var entryId = Utils.CheckNullString(drv["EntryID"]);
                    if (string.IsNullOrEmpty(entryId)) continue;

                    // Opens the message in the contacts folder's own store, identified by the
                    // EntryID kept in the snapshot.
                    var msg = rs.GetMessageFromID(entryId, Folder.StoreID);

                    if (msg == null) continue;

                    msg.Fields[Utils.CrmContactIdFreeMapiProp] = null;
                    msg.Fields[Utils.CrmLastSyncDateMapiProp] = null;
                    msg.Fields[Utils.CrmLastModifiedMapiProp] = null;
                    msg.Save();

                    // periodically clean up
                    if (i % 10 != 1) continue;
                    // At i = 1, 11, 21 and so on, the current message is released and a full
                    // collection with pending finalizers runs, so COM wrappers do not pile up
                    // across a large folder.
                    Utils.DisposeObject(msg);
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    GC.Collect();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "ClearAllContactIDs", ex.ToString());
            }
        }
        
        /// <summary>
        /// Joins first name, last name and company with single spaces and trims the ends only; e.g.
        /// "", "Lee", "Acme" gives "Lee Acme", while "Ann", "", "Acme" gives "Ann  Acme". Used only
        /// for log messages.
        /// </summary>
        internal string GetContactFullName(Contact contact)
        {
            return string.Format("{0} {1} {2}", contact.FirstName, contact.LastName, contact.Company).Trim();
        }
        
        /// <summary>
        /// Applies one server contact to Outlook. Contacts whose action is Delete or None, or whose
        /// server call failed, are skipped. Next the server ContactID is looked up in the snapshot.
        /// If no Outlook item is found, one is created when Globals.CreateContacts allows it.
        /// Finally the action decides between fixing only the ContactID (Insert, Update) and
        /// writing every field (List, Overwrite). index controls the periodic cleanup in the
        /// finally block.
        /// </summary>
        internal void SynchContact(Contact contact, int index)
        {
            Redemption.RDOContactItem rdoContact = null;
            try
            {
                var contactFullName = GetContactFullName(contact);

                var synchId = contact.SynchID;

                if (contact.Status.Action == ServerAction.Delete || contact.Status.Action == ServerAction.None)
                {
                    _logger.Info(Class + "SynchContact", "skipping '{0}'; server action = {1}", contactFullName, contact.Status.Action);
                    return;
                }

                if (!contact.Status.Success)
                {
                    _logger.Info(Class + "SynchContact", "skipping '{0}'; server action failed: {1}", contactFullName, contact.Status.Detail);
                    return;
                }
                
                // Obtained before the ContactID lookup because the no-difference path below stamps
                // dates through it.
                var rs = Utils.GetRdoSession();
                
                // check for a matching ContactID
                if (contact.ContactID != 0)
                {
                    // When a row matches, its EntryID replaces the server SynchID. The sync is
                    // skipped when Outlook's LastSynchDate is at or after the server's
                    // LastUpdated. For example, Outlook synched at 10:05 and server updated at
                    // 10:00 gives +300 s, so the contact is skipped; a server time of 10:06 gives
                    // −60 s, so the contact goes on to the comparison.
                    var olContact = GetContactByContactId(_contactsTable, contact.ContactID);
                    if (olContact != null)
                    {
                        // ContactID match found
                        synchId = olContact.SynchID;
                        
                        // check LastUpdate
                        if ((olContact.LastSynchDate - contact.LastUpdated).TotalSeconds >= 0.0)
                        {
                            _logger.Info(Class + "SynchContact", "skipping sync: Outlook LastSynchDate is the same or newer than WS change to '{0}'", contactFullName);
                            return;
                        }

                        // No field difference means only the sync stamps are brought forward, on
                        // the Outlook item and in the snapshot, so the same server change is not
                        // compared again.
                        if (!DiffContact(contact, olContact))
                        {
                            _logger.Info(Class + "SynchContact", "skipping sync: Outlook and WS sync properties match for '{0}'", contactFullName);
                            SetLastUpdated(synchId, contact.LastUpdated, rs);
                            SetRecordLastSynchDate(_contactsTable, contact.ContactID, contact.LastUpdated);
                            return;
                        }
                    }
                }

                // no ContactID match found, or record has a ContactID and needs a table update
                if (string.IsNullOrEmpty(synchId) && !Globals.CreateContacts)
                {
                    // Reached when there is neither a snapshot match nor a SynchID from the
                    // server, so there is nothing to update.
                    _logger.Info(Class + "SynchContact", "no existing contact for '{0}' and contact creation is disabled", contactFullName);
                    return;
                }

                // get the Outlook contact
                if (!string.IsNullOrEmpty(synchId))
                {
                    _logger.Verbose(Class + "SynchContact", "attempting to retrieve existing contact by EntryID");
                    // An empty store ID lets Redemption look up the EntryID without naming a
                    // store. The cast assumes the message is a contact item.
                    rdoContact = (Redemption.RDOContactItem)rs.GetMessageFromID(synchId, "");
                }
                else
                {
                    _logger.Verbose(Class + "SynchContact", "no match on ContactID and no valid EntryID");
                }

                if (rdoContact == null)
                {
                    if (!Globals.CreateContacts)
                    {
                        _logger.Info(Class + "SynchContact", "unable to retrieve existing contact for '{0}'; exiting because contact creation is disabled", contactFullName);
                        return;
                    }

                    if (!string.IsNullOrEmpty(synchId))
                    {
                        _logger.Warning(Class + "SynchContact", "unable to retrieve existing contact; treating as ServerAction.List");
                    }
                    else
                    {
                        _logger.Info(Class + "SynchContact", "creating new contact; treating as ServerAction.List");
                    }

                    var items = Folder.Items;
                    // The new item belongs to the default contacts folder. Its EntryID is not in
                    // the snapshot, so the UpdateRecordId call after Save finds no row for it.
                    rdoContact = (Redemption.RDOContactItem)items.Add("IPM.Contact");
                    // A created or unrecoverable item has no fields yet, so the action is forced
                    // to List and the full write below fills it.
                    contact.Status.Action = ServerAction.List;
                }

                if (rdoContact == null)
                {
                    _logger.Error(Class + "SynchContact", "failed to retrieve or create contact for '{0}'; aborting", contactFullName);
                    return;
                }

                // Actions other than the four listed here fall through without writing anything.
                switch (contact.Status.Action)
                {
                    case ServerAction.Insert:
                    case ServerAction.Update:
                        _logger.Info(Class + "SynchContact", "verifying ContactID ({0}) for '{1}'; server action = {2}", contact.ContactID, contactFullName, contact.Status.Action);
                        // Insert and Update only bring the ContactID property on the item in line
                        // with the server ID and keep the snapshot row in step. The other fields
                        // are left as they are.
                        var olContactId = rdoContact.ContactID();
                        if (olContactId == 0)
                        {
                            _logger.Info(Class + "SynchContact", "adding ContactID property ({0}) to '{1}'; server action = {2}", contact.ContactID, contactFullName, contact.Status.Action);
                            rdoContact.SetContactID(contact);
                            UpdateRecordId(_contactsTable, rdoContact.EntryID, contact.ContactID);
                        }
                        else if (olContactId != contact.ContactID)
                        {
                            _logger.Info(Class + "SynchContact", "updating ContactID ({0}) on '{1}'; server action = {2}", contact.ContactID, contactFullName, contact.Status.Action);
                            rdoContact.SetContactID(contact);
                            UpdateRecordId(_contactsTable, rdoContact.EntryID, contact.ContactID);
                        }
                        break;
                    case ServerAction.List:
                    case ServerAction.Overwrite:
                        _logger.Info(Class + "SynchContact", "full sync for '{0}'; server action = {1}", contactFullName, contact.Status.Action);
                        // Outlook's Title holds the name prefix, while JobTitle receives the
                        // server's Title.
                        rdoContact.Title = contact.Prefix;
                        rdoContact.FirstName = contact.FirstName;
                        rdoContact.LastName = contact.LastName;
                        rdoContact.JobTitle = contact.Title;
                        var tmpList = new List<string>();
                        if (!string.IsNullOrEmpty(contact.Address1))
                            tmpList.Add(contact.Address1.Trim());
                        if (!string.IsNullOrEmpty(contact.Address2))
                            tmpList.Add(contact.Address2.Trim());
                        if (!string.IsNullOrEmpty(contact.Address3))
                            tmpList.Add(contact.Address3.Trim());
                        // Non-empty address lines are trimmed and joined with CRLF, e.g. " 1 Main
                        // St ", "", "Suite 4" becomes "1 Main St\r\nSuite 4". LoadContactFromDrv
                        // splits on that separator when reading the contact back.
                        rdoContact.BusinessAddressStreet = tmpList.Count > 0 ? string.Join("\r\n", tmpList.ToArray()) : "";
                        rdoContact.BusinessAddressCity = contact.City;
                        rdoContact.BusinessAddressState = contact.State;
                        rdoContact.BusinessAddressPostalCode = contact.Zip;
                        rdoContact.BusinessAddressCountry = contact.Country;
                        // Company, web page and note are only overwritten when the server sends a
                        // value. DiffContact likewise compares these fields only when the server
                        // value is non-empty.
                        if (!string.IsNullOrEmpty(contact.Company))
                            rdoContact.CompanyName = contact.Company;
                        if (!string.IsNullOrEmpty(contact.WebAddress))
                            rdoContact.WebPage = contact.WebAddress;
                        if (!string.IsNullOrEmpty(contact.ContactNote))
                            rdoContact.Body = contact.ContactNote;
                        rdoContact.Email1Address = contact.Email;
                        rdoContact.BusinessFaxNumber = contact.Fax;
                        rdoContact.BusinessTelephoneNumber = contact.Phone1;
                        rdoContact.HomeTelephoneNumber = contact.Phone2;
                        rdoContact.MobileTelephoneNumber = contact.CellPhone;
                        // For a non-empty address, the type, display name and a resolved SMTP
                        // entry ID are set alongside the address.
                        if (!string.IsNullOrEmpty(contact.Email))
                        {
                            rdoContact.Email1AddressType = "SMTP";
                            rdoContact.Email1Address = contact.Email;
                            rdoContact.Email1AddressType = "SMTP";
                            rdoContact.Email1DisplayName = contact.Email;
                            rdoContact.Email1EntryID = Utils.CreateResolvedEmailSMTP(contact.Email, contact.Email);
                        }

                        rdoContact.SetContactID(contact);

                        // Saved after SetContactID, so the ID property is stored together with the
                        // field changes.
                        rdoContact.Save();

                        UpdateRecordId(_contactsTable, rdoContact.EntryID, contact.ContactID);
                        break;
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged here, unlike the other handlers, which log the full
                // exception text.
                _logger.Error(Class + "SynchContact", ex.Message);
            }
            finally
            {
                // Runs on every exit path, including the early returns above, so an item opened or
                // created in this call is always released.
                if (rdoContact != null)
                    Utils.DisposeObject(rdoContact);
                
                // periodically clean up
                if (index % 10 == 1)
                {
                    // Every tenth call (index 1, 11, 21, …) forces a full collection with
                    // finalizers, matching the cleanup in ClearAllContactIDs.
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    GC.Collect();
                }
            }
        }

        /// <summary>
        /// Stamps an Outlook item with the server's LastUpdated as LastSynchDate and the current
        /// UTC time as the CRM LastModified, then saves it. Does nothing when the EntryID cannot be
        /// opened; errors are logged and not rethrown.
        /// </summary>
        private void SetLastUpdated(string entryId, DateTime lastUpdated, Redemption.RDOSession session)
        {
            try
            {
                // A null store ID with Type.Missing leaves the lookup to the session rather than
                // to the contacts folder's store.
                var msg = session.GetMessageFromID(entryId, null, Type.Missing);

                if (msg == null) return;

                if (_prCrmLastSynchDate == 0)
                {
                   _prCrmLastSynchDate = (msg.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.LastSynchDate") | Utils.PT_TYPELIST.PT_SYSTIME);
                }
                if (_prCrmLastModified == 0)
                   _prCrmLastModified = (msg.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.LastModified") | Utils.PT_TYPELIST.PT_SYSTIME);

                // Both tags must be non-zero here; they come from GetMapiTable or from the lookups
                // just above.
                msg.Fields[_prCrmLastSynchDate] = lastUpdated;
                msg.Fields[_prCrmLastModified] = DateTime.UtcNow;
                
                msg.Save();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetLastUpdated", ex.ToString());
            }
        }

        /// <summary>
        /// Returns true when the server contact and the Outlook copy differ in the hashed fields.
        /// Country and LastUpdated are not part of the comparison.
        /// </summary>
        private bool DiffContact(Contact wsContact, Contact wsContactOL)
        {
            try
            {
                // The flags come from the server contact only and are applied to both hashes. An
                // empty server company, web address or note therefore never counts as a
                // difference, which matches the full write in SynchContact leaving those fields
                // alone when empty.
                var withCompany = !string.IsNullOrEmpty(wsContact.Company);
                var withWebAddress = !string.IsNullOrEmpty(wsContact.WebAddress);
                var withContactNotes = !string.IsNullOrEmpty(wsContact.ContactNote);

                return GetContactHash(wsContact, withCompany, withWebAddress, withContactNotes) != GetContactHash(wsContactOL, withCompany, withWebAddress, withContactNotes);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "DiffContact", ex.ToString());
                // A failed comparison counts as a difference, so the contact is synced rather than
                // skipped.
                return true;
            }
        }

        /// <summary>
        /// Concatenates the compared fields in a fixed order and hashes the result. Phones and the
        /// note go through the same Utils helpers on both sides. Both hashes are computed in one
        /// call, so string.GetHashCode need not be stable across runs.
        /// </summary>
        private int GetContactHash(Contact contact, bool company, bool web, bool notes)
        {
            var sb = new StringBuilder();
            sb.Append(contact.Prefix);
            sb.Append(contact.FirstName);
            sb.Append(contact.LastName);
            sb.Append(contact.Title);
            if (company) sb.Append(contact.Company);
            if (web) sb.Append(contact.WebAddress);
            sb.Append(contact.Address1);
            sb.Append(contact.Address2);
            sb.Append(contact.Address3);
            sb.Append(contact.City);
            sb.Append(contact.State);
            sb.Append(contact.Zip);
            sb.Append(contact.Email);
            sb.Append(Utils.CleanPhone(contact.Phone1));
            sb.Append(Utils.CleanPhone(contact.Phone2));
            sb.Append(Utils.CleanPhone(contact.Fax));
            sb.Append(Utils.CleanPhone(contact.CellPhone));
            if (notes) sb.Append(Utils.CleanBody(contact.ContactNote));

            return sb.ToString().GetHashCode();
        }
        /// <summary>
        /// Fills a new table from the folder's MAPITable in batches of 500 rows until GetRows
        /// returns null or an empty array. Only IPM.Contact classes with an EntryID are kept, and
        /// ContactIDs seen more than once are recorded in _dupeList. On an exception the rows
        /// loaded so far are returned.
        /// </summary>
        private DataTable LoadContactsToTable()
        {
            var tbl = InitContactsTable();
            var table = GetMapiTable();
            // Dupes are tracked per load; processedList holds the first sighting of each ID.
            _dupeList.Clear();
            var processedList = new List<int>();

            if (table == null)
            {
                _logger.Error(Class + "LoadContactsToTable", "exiting: failed to get MAPITable");
                return tbl;
            }

            if (table.RowCount == 0)
            {
                _logger.Info(Class + "LoadContactsToTable", "no items in folder");
                return tbl;
            }

            try
            {
                var rows = (Array) table.GetRows(500);
                do
                {
                    if (rows == null) break;

                    for (var row = 0; row < rows.Length; row++)
                    {
                        var aRow = (Array) rows.GetValue(row);
                        // A null row ends the current batch only; the next GetRows call still
                        // runs.
                        if (aRow == null) break;

                        // Any class starting with IPM.Contact is kept, including derived classes;
                        // other item types in the folder, such as IPM.DistList, are skipped.
                        var messageClass = Utils.CheckNullString(Convert.ToString(Utils.GetRowValue(aRow.GetValue(24), Utils.PT_TYPELIST.PT_TSTRING)));
                        if (string.IsNullOrEmpty(messageClass) || !messageClass.StartsWith("IPM.Contact")) continue;

                        var newRow = tbl.NewRow();
                        var entryId = Utils.GetEntryIdFromRow(aRow.GetValue(0));
                        // The long-term EntryID is preferred. The short-term one is the fallback,
                        // and a row with neither is dropped before it is added.
                        if (string.IsNullOrEmpty(entryId)) entryId = Utils.GetEntryIdFromRow(aRow.GetValue(1));
                        if (string.IsNullOrEmpty(entryId)) continue;
                        newRow["EntryID"] = entryId;
                        newRow["Prefix"] = Utils.GetRowValue(aRow.GetValue(2), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["FirstName"] = Utils.GetRowValue(aRow.GetValue(3), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["LastName"] = Utils.GetRowValue(aRow.GetValue(4), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Street"] = Utils.GetRowValue(aRow.GetValue(5), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["City"] = Utils.GetRowValue(aRow.GetValue(6), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["State"] = Utils.GetRowValue(aRow.GetValue(7), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Zip"] = Utils.GetRowValue(aRow.GetValue(8), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Country"] = Utils.GetRowValue(aRow.GetValue(9), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Title"] = Utils.GetRowValue(aRow.GetValue(10), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Phone1"] = Utils.GetRowValue(aRow.GetValue(11), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Phone2"] = Utils.GetRowValue(aRow.GetValue(12), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["CellPhone"] = Utils.GetRowValue(aRow.GetValue(13), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Fax"] = Utils.GetRowValue(aRow.GetValue(14), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Email"] = Utils.GetRowValue(aRow.GetValue(15), Utils.PT_TYPELIST.PT_TSTRING);
                        newRow["Company"] = Utils.GetRowValue(aRow.GetValue(16), Utils.PT_TYPELIST.PT_TSTRING);
                        // The body needs the EntryID already stored above, because long bodies are
                        // reread from the message.
                        newRow["ContactNote"] = GetBody(aRow, (string)newRow["EntryID"]);
                        newRow["LastModified"] = Utils.GetRowValue(aRow.GetValue(18), Utils.PT_TYPELIST.PT_SYSTIME);
                        newRow["Sensitivity"] = Utils.GetRowValue(aRow.GetValue(19), Utils.PT_TYPELIST.PT_LONG);
                        var contactId = Convert.ToInt32(Utils.GetRowValue(aRow.GetValue(20), Utils.PT_TYPELIST.PT_LONG));
                        newRow["ContactID"] = contactId;
                        // Zero means the item is not linked to a server contact and is excluded
                        // from duplicate tracking. E.g. IDs 4, 9, 4, 4 leave processedList [4, 9]
                        // and _dupeList [4].
                        if (contactId > 0)
                        {
                            if (processedList.Contains(contactId))
                            {
                                if (!_dupeList.Contains(contactId)) _dupeList.Add(contactId);
                            }
                            else
                            {
                                processedList.Add(contactId);
                            }
                        }
                        newRow["Subject"] = Utils.GetRowValue(aRow.GetValue(21), Utils.PT_TYPELIST.PT_TSTRING); 
                        newRow["LastSynchDate"] = Utils.GetRowValue(aRow.GetValue(22), Utils.PT_TYPELIST.PT_SYSTIME);
                        newRow["WebAddress"] = Utils.GetRowValue(aRow.GetValue(23), Utils.PT_TYPELIST.PT_TSTRING);
                        var sMod = Convert.ToDateTime(Utils.GetRowValue(aRow.GetValue(25), Utils.PT_TYPELIST.PT_SYSTIME));
                        // Items without the CRM LastModified property, whose value converts to
                        // DateTime.MinValue, fall back to their LastSynchDate. This gives the
                        // modified-contacts filter a value to compare against.
                        newRow["ServerLastModified"] = sMod == DateTime.MinValue ? newRow["LastSynchDate"] : sMod;
                        tbl.Rows.Add(newRow);
                    }
                    // The next batch continues from where the previous GetRows left the table's
                    // position.
                    rows = (Array)table.GetRows(500);
                }
                while (rows != null && rows.Length > 0);
                _logger.Verbose(Class + "LoadContactsToTable", "loaded {0} unfiltered records",tbl.Rows.Count);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "LoadContactsToTable", ex.ToString());
            }
            return tbl;
        }

        /// <summary>
        /// Returns the body from the table row when it is empty or shorter than 255 characters.
        /// Longer bodies are read from the message itself. If that read fails or the message is
        /// missing, the table value is returned.
        /// </summary>
        private string GetBody(Array row, string entryId)
        {
            var body = Convert.ToString(Utils.GetRowValue(row.GetValue(17), Utils.PT_TYPELIST.PT_TSTRING));
            try
            {
                // The non-short-circuit | still evaluates body.Length. Convert.ToString gives an
                // empty string rather than null for a null value, so that is safe here.
                if (string.IsNullOrEmpty(body) | body.Length < 255)
                {
                    return body;
                }

                var session = Folder.Session;
                var msg = session.GetMessageFromID(entryId, Folder.StoreID);
                if (msg != null)
                    return msg.Body;
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetBody", ex.ToString());
            }
            return body;
        }

        /// <summary>
        /// Column names here are the ones used by the RowFilter and Select expressions and by
        /// LoadContactFromDrv. The DateTime columns allow the #date# and column-to-column
        /// comparisons in GetModifiedContacts.
        /// </summary>
        private DataTable InitContactsTable()
        {
            var tbl = new DataTable {TableName = "Contacts"};
            // phys contact props
            tbl.Columns.Add("EntryID", typeof(string));
            tbl.Columns.Add("Prefix", typeof(string));
            tbl.Columns.Add("FirstName", typeof(string));
            tbl.Columns.Add("LastName", typeof(string));
            tbl.Columns.Add("Street", typeof(string));
            tbl.Columns.Add("City", typeof(string));
            tbl.Columns.Add("State", typeof(string));
            tbl.Columns.Add("Zip", typeof(string));
            tbl.Columns.Add("Country", typeof(string));
            tbl.Columns.Add("Title", typeof(string));
            tbl.Columns.Add("Phone1", typeof(string));
            tbl.Columns.Add("Phone2", typeof(string));
            tbl.Columns.Add("CellPhone", typeof(string));
            tbl.Columns.Add("Fax", typeof(string));
            tbl.Columns.Add("Email", typeof(string));
            tbl.Columns.Add("Company", typeof(string));
            tbl.Columns.Add("ContactNote", typeof(string));
            tbl.Columns.Add("WebAddress", typeof(string));
            tbl.Columns.Add("LastModified", typeof(DateTime));

            // sync props
            tbl.Columns.Add("Sensitivity", typeof(int));
            tbl.Columns.Add("ContactID", typeof(int));
            tbl.Columns.Add("LastSynchDate", typeof(DateTime));
            tbl.Columns.Add("ServerLastModified", typeof(DateTime));
            tbl.Columns.Add("Subject", typeof(string));
            return tbl;
        }

        /// <summary>
        /// Copies one snapshot row into a Contact, with EntryID as SynchID. A conversion failure,
        /// such as a DBNull in a date column, is logged and the partly filled Contact is still
        /// returned, so this method never returns null.
        /// </summary>
        private Contact LoadContactFromDrv(DataRowView row, bool init = false)
        {
            var rVal = new Contact();
            try
            {
                rVal.SynchID = Utils.CheckNullString(row["EntryID"]);
                rVal.Prefix = Utils.CheckNullString(row["Prefix"]);
                rVal.FirstName = Utils.CheckNullString(row["FirstName"]);
                rVal.LastName = Utils.CheckNullString(row["LastName"]);

                // contacts without a name fall back to the subject
                if (string.IsNullOrEmpty(rVal.FirstName + rVal.LastName))
                {
                    rVal.LastName = Utils.CheckNullString(row["Subject"]);
                }

                var street = Utils.CheckNullString(row["Street"]);
                if (!string.IsNullOrEmpty(street))
                {
                    // Splits the CRLF-joined street into at most three lines, dropping the LF;
                    // e.g. "1 Main\r\nSuite 4" gives Address1 "1 Main" and Address2 "Suite 4". Any
                    // fourth line is ignored.
                    var saddr = street.Split('\r');
                    rVal.Address1 = saddr[0].Replace("\n", "");
                    if (saddr.Length > 1)
                    {
                        rVal.Address2 = saddr[1].Replace("\n", "");
                    }
                    if (saddr.Length > 2)
                    {
                        rVal.Address3 = saddr[2].Replace("\n", "");
                    }
                }
                
                rVal.City = Utils.CheckNullString(row["City"]);
                rVal.State = Utils.CheckNullString(row["State"]);
                rVal.Zip = Utils.CheckNullString(row["Zip"]);
                rVal.Country = Utils.CheckNullString(row["Country"]);
                rVal.Title = Utils.CheckNullString(row["Title"]);
                rVal.Phone1 = Utils.CheckNullString(row["Phone1"]);
                rVal.Phone2 = Utils.CheckNullString(row["Phone2"]);
                rVal.CellPhone = Utils.CheckNullString(row["CellPhone"]);
                rVal.Fax = Utils.CheckNullString(row["Fax"]);
                rVal.Email = Utils.CheckNullString(row["Email"]);
                rVal.Company = Utils.CheckNullString(row["Company"]);
                rVal.ContactNote = Utils.CheckNullString(row["ContactNote"]);
                rVal.WebAddress = Utils.CheckNullString(row["WebAddress"]);
                // Outlook's modification time becomes LastUpdated, which SynchContact compares
                // against the server's LastUpdated.
                rVal.LastUpdated = Convert.ToDateTime(row["LastModified"]);
                rVal.ContactID = Convert.ToInt32(init ? row["Sensitivity"]: row["ContactID"]);
                rVal.LastSynchDate = Convert.ToDateTime(row["LastSynchDate"]);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "LoadContactFromDRV", ex.ToString());
            }
            return rVal;
        }
    }
}
