Option Strict On

Partial Public Class clVersions

    ''' <summary>
    ''' Builds the full release history as one StringBuilder, newest release first. The output order
    ''' is exactly the order of the Append calls, so moving a block moves it in the text. Every
    ''' piece is a string literal and there is no input or branching, so each call produces the same
    ''' text. Callers get a StringBuilder, not a String, and must call ToString to get the text.
    ''' </summary>
    Public Function GetChangeLog() As Text.StringBuilder
        ' A new builder is created on every call and stored in the field strChangeLog, so text
        ' from an earlier call is never carried over. The returned object is this same instance,
        ' so until the next call the field and the caller's reference are one object. Appending to
        ' the returned builder therefore also changes strChangeLog. A later call replaces the
        ' field but leaves a builder an earlier caller already holds unchanged.
        strChangeLog = New Text.StringBuilder()

        ' Release headers end with "::", and the newest release comes first. A new release belongs
        ' above this line, directly after the builder is created. Append returns the same builder,
        ' which is what lets the AppendLine calls be chained in one statement. AppendLine with no
        ' argument adds only Environment.NewLine, so two calls after a line leave one blank line
        ' below it.
        strChangeLog.Append("Change Log for Release v11.17.007::").AppendLine().AppendLine()

        ' Each component heading starts its own list numbered from 1. The numbers are plain text
        ' inside the literals and nothing renumbers them, so inserting an entry means editing the
        ' numbers that follow it by hand.
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        ' The Server list of this release has two entries, numbered 1 and 2, and here it comes
        ' before the Client list. Older releases below put the Client list first. Reordering
        ' components means moving a heading together with all of its numbered literals as one
        ' block, because nothing but source order decides where each line lands.
        strChangeLog.Append("1.Fix: Issue with Portal Connector Service fixed.").AppendLine().AppendLine()
        ' The dash after "New" here is an en dash character, not a hyphen. These literals mix both
        ' dash forms and also use curly apostrophes, and all such non-ASCII characters reach the
        ' output exactly as written.
        strChangeLog.Append("2.New – Updated RBS Server to handle older version of clients effectively.").AppendLine().AppendLine()

        ' This dash rule only separates the Server and Client parts of the same release. It is
        ' ordinary text and carries no meaning beyond layout.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The Client heading starts a fresh count at 1. One blank line sits between it and the
        ' dash rule above, because the rule's literal ends with two AppendLine calls.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' Quoted words inside entries use single quotes. A double quote inside a VB string literal
        ' would have to be written twice, so single quotes keep every literal in this method free
        ' of escaping.
        strChangeLog.Append("1.Fix -  Issues with 'Resume' in Restore module fixed.").AppendLine().AppendLine()
        ' Two spaces follow the hyphen here, and another double space appears inside the sentence.
        ' Every space in a literal is kept, so the doubled gaps show in the output.
        strChangeLog.Append("2.Fix -  DR.ini is retained irrespective of  purge sync settings.").AppendLine().AppendLine()
        ' Each entry is a single Append of its whole text followed by two AppendLine calls. One
        ' statement therefore equals one printed paragraph plus one blank line, and a new entry
        ' should copy this whole statement shape.
        strChangeLog.Append("3.Fix – Rare issues with delete files from RBS Server module fixed.").AppendLine().AppendLine()
        ' This literal ends with a space before its closing quote. Append keeps trailing spaces,
        ' so the printed line ends in an invisible space. Anything that later trims or compares
        ' these lines would see it.
        strChangeLog.Append("4.New – Redundancy check added to client sync module to verify client catalogue transfer. ").AppendLine().AppendLine()
        ' The digits in this sentence are plain text. No value in this method is formatted or
        ' parsed, so numbers inside entries are never treated as numbers.
        strChangeLog.Append("5.Fix - Random 530 errors on transfer module fixed.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix - Random 530 errors on transfer module fixed.").AppendLine().AppendLine()
        ' This entry is one long literal holding two sentences. The slash and the punctuation
        ' around it print unchanged. The note that follows is a separate Append, so it starts its
        ' own paragraph after one blank line.
        strChangeLog.Append("7.New -  Advanced Security module added to client restore and delete module to prevent data access. In case of reinstall, client finger print must be refreshed from RBS Manager/ Web manager client account settings.").AppendLine().AppendLine()
        ' This unnumbered "Note:" line belongs to item 7 only by its position. It must stay
        ' directly after that entry whenever items are moved or added.
        strChangeLog.Append("Note:  add 'TokenCheck=True' to 'Backupsetup.ini' (default client installer folder or client installed folder – for existing clients).").AppendLine().AppendLine()
        ' Numbering continues at 8 after the unnumbered note. The note takes no number of its own
        ' and does not shift the count.
        strChangeLog.Append("8.Fix -  Rare issues with restore interface (Not responding mode) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix -  Rare issues with restore interface (Not responding mode) fixed.").AppendLine().AppendLine()
        ' Only the leading digits and period carry the numbering. The hyphen in the middle of this
        ' entry, which joins a feature name to its description, is ordinary text.
        strChangeLog.Append("10.New -  Suspend backup set - Back up job can be put to suspend mode from  client schedule or from RBS Remote manage.").AppendLine().AppendLine()
        ' Two spaces sit between the label and the hyphen, and the literal ends with a space. In a
        ' fixed-width font this line is therefore wider than its visible words suggest.
        strChangeLog.Append("11.New  -  Update made to restore module to avoid DB dead lock. ").AppendLine().AppendLine()
        strChangeLog.Append("12.New – Updates made to restore module to reduce UI refresh rate.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix -  Rare UI issues with restore interface fixed.").AppendLine().AppendLine()
        ' Item 14 is the last entry of the Client list. The quoted phrase uses single quotes, and
        ' the literal ends with a trailing space that is carried into the output.
        strChangeLog.Append("14.Fix  - Issues with 'Restore all' fixed. ").AppendLine().AppendLine()

        ' The same dash-rule literal used between Server and Client is used again here, between
        ' Client and the web manager part, so this release has three parts divided by two rules.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The web manager part of this release holds a single numbered item.
        strChangeLog.Append("Web Manager:").AppendLine().AppendLine()
        ' This entry contains a curly apostrophe and two en dashes. They enter the StringBuilder
        ' as ordinary .NET string characters. How they display depends on the encoding used
        ' wherever the text is later written or shown.
        strChangeLog.Append("1.New – You can view entire client’s schedule jobs from web manager – Backup schedule report.").AppendLine().AppendLine()

        ' The spacing between releases comes only from the AppendLine calls on the previous
        ' release's last entry. Here that entry ends with two, so this header follows after a
        ' single blank line. Many releases further down end with four or three calls and get wider
        ' gaps.
        strChangeLog.Append("Change Log for Release v11.17.006::").AppendLine().AppendLine()

        ' In this release the dash rule comes between the header and the first component. In the
        ' release above, the rule instead separates its components.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' In this release the Client list comes first and the Server list follows it.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' Every entry in this Client list puts a colon straight after its label. The releases
        ' above use hyphens and en dashes in the same place. The choice affects only how the line
        ' reads.
        strChangeLog.Append("1.Fix: Issue with Exchange Mailbox restores as .PST files fixed.").AppendLine().AppendLine()
        ' The number in the middle of this entry is text inside the literal. Nothing converts or
        ' checks it.
        strChangeLog.Append("2.Fix: Issue with backing up Digital camera .jpb files with invalid Created date example., year 2153 is fixed.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix: Issue with SQL Plugin backups fixed.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix: Issue with ‘Delete files from server’ for Unicode Files fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix: Issue with Unicode files backup to Local Mirror/Cloud Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("6.New: Backup log now displays IP Address of RBS Server. ").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix: Issue with Advanced GUI not showing File attributes is fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix: Issue with Set Archive Flag function for files with filenames exceeding 259 characters is fixed.").AppendLine().AppendLine()
        ' The en dash in the middle of the sentence separates a feature from its purpose. It is
        ' one character of the literal like any other.
        strChangeLog.Append("9.New: In Advanced GUI, enable multi-select and property SIZE calculations – to make more like Explorer for estimating backup size.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix: Issues with Sporadic ODBC Errors during Synch Purge is Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix: Logs displaying False positive on MaxFileSize").AppendLine().AppendLine()
        ' This literal has no closing period, unlike most of its neighbours. Text is appended
        ' exactly as given, so punctuation differences show in the output.
        strChangeLog.Append("12.Fix: Issue with Exchange Mailbox Restore on Exchange 2010 and Higher is fixed").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix: Rare issues with Exchange Mailbox Backup for Exchange server 2010 fixed.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix: Issue with backing up Exchange Mailbox (Exchange Server 2010 and Higher) with single quote in the mailbox name Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix: Rare issues with RBS Server side restore fixed.").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix: Rare issues with RBS Server side restore fixed.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix: Issue with backing up Exchange Mailbox (Exchange Server 2010 and Higher) with Special Character in the mailbox name Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix: Issue with Exchange Mailbox backup for Exchange 2007 is fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix: Issue with files restored in uppercase during Restore All Option in NGRestore fixed.").AppendLine().AppendLine()
        strChangeLog.Append("20.Fix: Rare cases of Error - Invalid Cast Exception) in Delete Control is fixed.").AppendLine().AppendLine()

        ' The Server heading follows the Client list with no dash rule. Only the blank line left
        ' by the previous entry separates the two parts.
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        ' The Server list here restarts at 1 and has three items. Its first entry has the same
        ' wording as the first Server entry of the release above. Each release block is
        ' self-contained, so matching text in two blocks prints twice.
        strChangeLog.Append("1.Fix: Issue with Portal Connector Service fixed.").AppendLine().AppendLine()
        strChangeLog.Append("2.New: New option added in RBSManager and WebManager to Include/Exclude Endpoint for Mirror service.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix: Rare cases of Error in decryption/Decompress catalog file during RBS Server side restore is fixed.").AppendLine().AppendLine()

        ' This header is followed at once by a dash rule, the same layout as the release above.
        ' The dashed comment lines in the source between blocks are VB comments. They are never
        ' appended and never reach the output.
        strChangeLog.Append("Change Log for Release v11.17.000::").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' This release lists Server before Client and ends with a web manager list, three parts in
        ' total, with no dash rules between them.
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        ' Each entry is one literal with no line breaks inside it, however long it is. Any
        ' wrapping is left to whatever displays the text.
        strChangeLog.Append("1.New : RBS Mirror Plugin – once installed and configured on RBS Serve. Mirror exe runs on background and copies the RBS Server installed folder and respective root directory to Local or network location.Once the first copy is done, mirror plugin will constantly update the Secondary location (Mirrored location) and make sure it’s exactly same as primary. Also RBS Server DB along with RBS Server installed folder gets mirrored as well.").AppendLine().AppendLine()
        strChangeLog.Append("2.New : Watch Dog service - Four major functions of RBS Watch Dog service monitors/reports/ backups and alerts.").AppendLine().AppendLine()
        strChangeLog.Append("3.New : RBS Server now records clients SQL server version number, which can be used for RBS Server disk restore.").AppendLine().AppendLine()
        strChangeLog.Append("4.New : Added purge settings for RBS Monitor and portal connector log files.").AppendLine().AppendLine()
        strChangeLog.Append("5.New : RBS Server SQL DB backup now retains 7 copies RBS Server DB.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix - mirror issues with SQL plugin DB selection fixed.").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix: Issues with Disk restore fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix : Rare cases of Endpoint schedule setting missing on RBS Server fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix : Installer issues with icon changes fixed.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix : Mirror dll update issues with RBS Manager fixed.").AppendLine().AppendLine()
        ' Item 11 is the last Server entry. The parentheses inside are plain characters and need
        ' no escaping in a VB literal.
        strChangeLog.Append("11.Fix : Client task scheduler issue after settings update (schedule changed from RBS Server Remote manage) fixed.").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' The Client list restarts its numbering at 1 directly after the Server list's last entry.
        ' The heading literal is the only thing that marks where one list ends and the next
        ' begins.
        strChangeLog.Append("1.New : rbclient can sense the disk changes and create default Temp backup folders and local store automatically.").AppendLine().AppendLine()
        ' The same wording appears again as item 2 of the web manager list below. Each is its own
        ' Append, so a change to the text in one place leaves the other as it was.
        strChangeLog.Append("2.New : Client new initiates full backup when you change the backup type to Full from Incremental.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix - Changes made to Rbclient GUI to be more responsive to user actions.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix : mirror Install shield issues with the rbclient fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix : Client auto features update from Config file issues fixed.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix : Rare backup issues with 32 Bit Operating systems fixed.").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix : Rare issues with Full image backups with 32 Operating systems fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix : Rare issues in client SQL backend conversion fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix : Issues with Full Image backup scheduled fixed.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix : SQL plugin auto include new DB fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix : Issues in restoring mailbox to pst fixed.").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix : Latest backup engine hotsite backup issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix : Restore logs updated to give more info on restore progress.").AppendLine().AppendLine()
        ' The space just inside the opening parenthesis is kept, like every other space in these
        ' literals.
        strChangeLog.Append("14.Fix : Issues creating windows task scheduler ( accounts with special char password fixed).").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix : Rare cases of subscript Error 9 – SQL plugin fixed.").AppendLine().AppendLine()
        ' Item 16 ends the Client list. The web manager heading appended next starts its own
        ' count.
        strChangeLog.Append("16.Fix : Issues creating task from Simple interface fixed.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("RBS WebManager:").AppendLine().AppendLine()
        ' This single literal carries two labels, one at its start and a second one part-way
        ' through. It therefore prints as one paragraph although it describes two changes.
        ' Splitting it would need a second Append statement and new numbers for everything after
        ' it.
        strChangeLog.Append("1.New : Webmanager now by default builds client with custom icon files ( Even after upgrade). New: Smart full backup – In case of failure or partial first full backup client automatically initiates full backup again in next schedule.").AppendLine().AppendLine()
        strChangeLog.Append("2.New : Client new initiates full backup when you change the backup type to Full from Incremental.").AppendLine().AppendLine()

        ' From the newest release down to this one, every header writes its version with a leading
        ' "v". The next header drops it.
        strChangeLog.Append("Change Log for Release v11.16.020::").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The Client list of this release runs from 1 to 45 before the Server heading. The count
        ' exists only in the text of the literals.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' No space separates the colon from the text here, so the words run straight on from the
        ' label in the output.
        strChangeLog.Append("1.New:purge module is 70% more efficient and faster. Now latest backup engine can handle large number of files with all types of retention settings.").AppendLine().AppendLine()
        ' From this item through item 9 the entries carry no label after the number. The label is
        ' a convention of the text, not something this method requires.
        strChangeLog.Append("2.Restore interface has files root Directory sorting, making restore file selection much easier.").AppendLine().AppendLine()
        strChangeLog.Append("3.RBClient sends base SQL database in case there are issues sending just the patch.").AppendLine().AppendLine()
        ' VB string literals have no backslash escapes, so every backslash in this path prints
        ' exactly as written.
        strChangeLog.Append("4.We can set the time for the Synchronization process by adding the Key 'PurgeMinutes=240' in 'BackupSetUp.ini' File ( C:\Program Files (x86)\QuadaVio\BackupSetUp.ini).").AppendLine().AppendLine()
        strChangeLog.Append("5.Backup set global exceptions updated to handle virtual directories.").AppendLine().AppendLine()
        strChangeLog.Append("6.Client side restore module updated for faster file restore.").AppendLine().AppendLine()
        strChangeLog.Append("7.File restore engine updated. It is now 50% faster than before.").AppendLine().AppendLine()
        strChangeLog.Append("8.Date sort option added to Restore interface.").AppendLine().AppendLine()
        strChangeLog.Append("9.Image backup plugin now uses the latest fast backup engine.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix: Bit Backup issues with client SQL backend fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix: Issues with delete interface (large files delete) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix: Delete files from Server UI issues fixed.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix: Removed redundant UI messages.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix: Unicode character backup issues with Modified/ Date time issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix: Rare cases of Restore issues with upper case files fixed.").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix: Issues with client side DB Convert (Access to MSSQL) utility fixed.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix: Rare cases of backup termination due to false positive (temp space threshold) report issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix: Rare cases of backup termination due to false positive (temp space threshold) report issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix: Temp folder redirection issue with client SQL backend fixed.").AppendLine().AppendLine()
        ' The exception number in this entry is text. Nothing here looks it up.
        strChangeLog.Append("20.Fix: Rare cases of Sync Exception 3464 fixed.").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix: Unicode files backup issues with client SQL backend fixed.").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix: Issues with 'Max file size' backup restrictions fixed.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix: Rare case of restore issues with empty key files (No encryption and compression) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix: Latest backup engine can now handle all files with Unicode characters.").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix: Rare cases of issues with 'last modified date/ time' fixed.").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix: Changes made to clients purge settings to hold the base backup set.").AppendLine().AppendLine()
        strChangeLog.Append("27.Fix: Client files root directory reference fixed.").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix: Restore catalogue reference issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("29.Fix: Rare cases of backup set creation failure fixed.").AppendLine().AppendLine()
        strChangeLog.Append("30.Fix: Client DB covert module updated to handle long file names.").AppendLine().AppendLine()
        strChangeLog.Append("31.Fix: Latest backup engine updated to handle file expectations due to database lockup during large backup.").AppendLine().AppendLine()
        strChangeLog.Append("32.Fix: Session log now has complete backup fingerprint on each phase updated.").AppendLine().AppendLine()
        strChangeLog.Append("33.Fix: Temp space exceeded (Dead lock with prepare and transfer) issue fixed.").AppendLine().AppendLine()
        ' Two spaces on each side of the hyphen in this entry print as written.
        strChangeLog.Append("34.Fix: Purge error  -  Excp  6 over issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("35.Fix: Sync error Excp – 91 object variable issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("36.Fix: Volume restore status updated on restore interface.").AppendLine().AppendLine()
        strChangeLog.Append("37.Fix: Scheduler Box now updates backup sets from dropdown option.").AppendLine().AppendLine()
        strChangeLog.Append("38.Fix: SQL time out issue fixed in latest backup engine.").AppendLine().AppendLine()
        strChangeLog.Append("39.Fix: NG Client writing Global Filter exclusions twice in the backup log.").AppendLine().AppendLine()
        strChangeLog.Append("40.Fix: SQL Plugin Backup logs contains the DB name entry twice.").AppendLine().AppendLine()
        strChangeLog.Append("41.Fix: Sync failure with single quotes and Unicode character files fixed.").AppendLine().AppendLine()
        strChangeLog.Append("42.Fix: Client restore UI can now be moved across the screen without getting to Not Responding state.").AppendLine().AppendLine()
        strChangeLog.Append("43.Fix: Scan module performance updated (Modified Date/Time), Scan time reduced by 50% in latest backup engine.").AppendLine().AppendLine()
        strChangeLog.Append("44.Fix: Client side Restore error on log as 'File not exists' fixed.").AppendLine().AppendLine()
        ' Item 45 ends the Client list. The Server heading follows with no dash rule between them.
        strChangeLog.Append("45.Fix: NTFS permission restore issue fixed.").AppendLine().AppendLine()
        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        ' Items 1 and 2 of this Server list carry no label after the number, while items 3 onward
        ' use the colon form.
        strChangeLog.Append("1.Remote manage can now handle purge location settings.").AppendLine().AppendLine()
        ' The percentage in this entry is plain text and is not calculated anywhere in this
        ' method.
        strChangeLog.Append("2.RBS Server side restore has new 'Restore all' module for faster full restore reducing the full restore time by 40%.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix: Rare issues in sending email notifications fixed.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix: RBS manage quota report discrepancy fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix: Issues with 'Import data' Module fixed.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix: RBS Server side restore issues with long file names fixed.").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix: Issues with coupons (Tied to plans) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix: RBS Server side restore issues with long file names fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix: Rare issues with disk restore time out issues (with SQL backed) Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix: Rare cases of RBS license update failure issue fixed.").AppendLine().AppendLine()
        ' Item 11 is the last Server entry before the web manager heading.
        strChangeLog.Append("11.Fix: RBS Server DB convert module updated to handle updated failures.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("RBS Web Manager:").AppendLine().AppendLine()
        ' This web manager heading is worded differently from the web manager headings in other
        ' releases. Headings are free text, and nothing in this method matches them against one
        ' another.
        strChangeLog.Append("1.Fix: Issues with web manager (any canceled operations) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("2.Fix: Plans missing in web-manager partner login fixed.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix: Rare cases of Endpoints/ Account group delete issues from web-manager fixed.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix: Image preview issues with web-manager fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix: Issues with web manager (any canceled operations) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix: Issues with coupons (Tied to plans) fixed.").AppendLine().AppendLine()
        ' Item 7 closes the release. The next header follows after one blank line.
        strChangeLog.Append("7.Fix: Disk Resource report issues with Web Manager fixed.").AppendLine().AppendLine()

        ' This header writes the version in four parts and without the "v" prefix. Nothing in this
        ' method reads or compares version text, so the format only affects what readers see.
        strChangeLog.Append("Change Log for Release 11.16.7.0::").AppendLine().AppendLine()

        ' This dash rule sits directly under the release header, before the Client heading, as in
        ' the releases above.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' The apostrophe in this entry is a single quote inside a double-quoted literal, so it is
        ' written once.
        strChangeLog.Append("1.New - The Hot Site switch on the Partner's Portal is now available only for partners with Priority support.").AppendLine().AppendLine()
        ' The three sentences of item 2 share one literal. The registry path and value that belong
        ' to it follow as separate indented literals.
        strChangeLog.Append("2.New - A Registry key has been added to define the value of one kilobyte as either 1000 bytes or 1024 bytes. This improves the accuracy of some of the reports. The value is based on a registry key.").AppendLine().AppendLine()
        ' Continuation lines of an entry are marked only by their leading spaces. Here each one
        ' ends with two AppendLine calls, so they print as separate paragraphs with blank lines
        ' between them. Entries that end their continuation lines with a single AppendLine print
        ' as a tight block instead.
        strChangeLog.Append("   HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\RBSMgr").AppendLine().AppendLine()
        ' The value line is indented by three spaces, like the path above it. The indentation
        ' comes only from the spaces inside the literals.
        strChangeLog.Append("   QuotaCon - 1000 or 1024").AppendLine().AppendLine()
        ' Numbering resumes at 3 after the two indented lines, which carry no numbers.
        strChangeLog.Append("3.New - A Log Level control has been added to the Endpoint interface.").AppendLine().AppendLine()
        strChangeLog.Append("4.New – 'Connecting' status has been added to the Endpoint’s backup log.").AppendLine().AppendLine()
        strChangeLog.Append("5.New – Changes were made to the Disaster Recovery module to fetch the latest Endpoint catalog ten times faster than before.").AppendLine().AppendLine()
        strChangeLog.Append("6.New – An 'override temp share' has been added for Exchange servers.").AppendLine().AppendLine()
        ' This entry ends with a colon and is completed by the two indented lines that follow. The
        ' three literals must stay together and in this order.
        strChangeLog.Append("7.New – While backing up an Exchange server, the RBackup Endpoint will now check the temp path and recreate it if necessary. This is controlled with the registry key:").AppendLine().AppendLine()
        strChangeLog.Append("   HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server\").AppendLine().AppendLine()
        strChangeLog.Append("   OverrideTempShare=True (By default is False)").AppendLine().AppendLine()
        strChangeLog.Append("8.New – Removed RBS Manager initial prompt.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix - Removed the Endpoint Logs option from Web Manger.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix - Backup Schedule issues with Windows Task scheduler fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix - Validation issue in SQL plug-in backup.").AppendLine().AppendLine()
        ' The joined word with digits at its end is a plain token in the text. Nothing reads it as
        ' a name or a number.
        strChangeLog.Append("12.Fix - Delete Backup Set orphaned records are now completely cleared from path and LongPaths256.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix - Type Mismatch Error 13 in NGClient.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix - Server side restore - fixed a decompression issue.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix - Updates were made to the restore module.").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix - Updates were made to Endpoint transfer module to avoid Server overloading.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix - Restore - Clear button now resets all filters and clears already marked files.").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix - File count mismatch on Resume Backup fixed.").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix - Endpoint catalog sync issues with the Endpoint when using the SQL back-end fixed.").AppendLine().AppendLine()
        ' The run of x characters in the file name is literal text. It is not a placeholder that
        ' any code fills in.
        strChangeLog.Append("20.Fix - Server-side Restore – Changed the log file name format from RestoreLog.log to RestoreLog.log_xxxx.log and placed it to RBS Server installation folder.").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix - Disaster Recovery log is now kept in Endpoint’s installation folder.").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix - Registration issues when using the DES encryption key fixed.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix - Endpoint Quota report in the Web Manager and RBS Manager are now merged with the Disk Resources Report.").AppendLine().AppendLine()
        ' This entry ends with the quoted phrase and no period.
        strChangeLog.Append("24.Fix - The Disaster Recovery option in the Web Manager will no longer prompt 'New Registration or Disaster Recovery'").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix -  Rare issue of account group not updated in key file fixed.").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix - RBS Server restores issues with endpoints while using the SQL backend fixed.").AppendLine().AppendLine()
        strChangeLog.Append("27.Fix - Partial Backup missing from Web Manager logs fixed.").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix - Web Manager user registration form validation issue fixed.").AppendLine().AppendLine()
        ' The two extra AppendLine calls on this release's last entry leave three blank lines
        ' before the next release header. The releases from here down to 11.11.000 end the same
        ' way.
        strChangeLog.Append("29.Fix - Error - 0 in Exchange 2010 fixed.").AppendLine().AppendLine().AppendLine().AppendLine()

        'For next history
        strChangeLog.Append("Change Log for Release 11.16.6.0::").AppendLine().AppendLine()

        ' This dash rule sits under the release header. The component headings that follow the
        ' first one carry their own shorter rules.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The Client list of this release runs from 1 to 37. The single unnumbered example line
        ' after item 21 does not take a number.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' Two sentences share this literal. Together they make one printed paragraph.
        strChangeLog.Append("1.New - Image backup engine now supports VHDX drive. By default image backup plugin skips free space.").AppendLine().AppendLine()
        strChangeLog.Append("2.New - Auto Select feature included in latest backup engine.").AppendLine().AppendLine()
        strChangeLog.Append("3.New – Each end point forced to send latest escrow file to server ( First backup after upgrade).").AppendLine().AppendLine()
        strChangeLog.Append("4.New – Backup log now has more  information about the Log Level currently set.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix - Session info file has detailed information about the files exceed the Maxfile size.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix – Client backup goes on infinite loop ( Could designation missing or inaccessible ) fixed.").AppendLine().AppendLine()
        ' This literal and the two after it each end with a space before the closing quote. All
        ' three printed lines therefore carry a trailing space.
        strChangeLog.Append("7.Fix - Rare exchange mailbox restore issues fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix - Minor UI issues with Restore interface fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix – Restore module updated to handle secure connection termination. ").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix - Minor UI issues with new backup progress screen fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix - Issues with Restore status bar fixed.").AppendLine().AppendLine()
        ' This entry has no period and ends at the closing parenthesis.
        strChangeLog.Append("12.Fix - changes made to restore interface to avoid opening of multiple restore interface (accidently)").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix - Sometimes files get restored to original location (when you click on cancel button ) fixed").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix - Cancel button in rbclient SQL convert window, now revert client back to MSACCESS and open the client.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix – Minor changes to session log details.").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix – Client is configured to use default cloud location in case the location is not set.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix - UI issues with delete interface fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix – Restore/ Delete issues with 'Manual date search fixed' ").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix – Rare cases of temp folders not been cleared from cloud storage location fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("20.Fix - virtual exclusions issues with client ( SQL backed ) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix - Client hung up during restore fixed.").AppendLine().AppendLine()
        ' This "Example" line has no number and is tied to item 21 above only by its position. It
        ' must move together with that entry.
        strChangeLog.Append("Example - Filename - C:\Program Files (x86)\QuadaVio\BackupSetUp.ini Key name - OverrideSQL – True").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix - rbclient restore error 'Timeout period elapsed  prior to completion '( SQL Backend) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix - Fixed Large file transfer issue ( Especially in case of slow network  fixed)..").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix - Fixed   Multiple versions of rbclient running simultaneously.").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix - Fixed issues with Bandwidth throttling in latest backup engine fixed.").AppendLine().AppendLine()
        ' Item 26 carries the "New" label among entries that carry the other label. The list mixes
        ' both kinds in one count instead of grouping them.
        strChangeLog.Append("26.New - Client catalogue keeps track of client version  (each file been backedup).").AppendLine().AppendLine()
        strChangeLog.Append("27.Fix - Rare issues with encryption module 'Error 666' fixed.").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix – Rare cases of Bit Backup issue (backing up locked file) fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("29.Fix – Changed made to client and server to handle partial file transfer.").AppendLine().AppendLine()
        strChangeLog.Append("30.Fix – Rare cases of  SQL plugin backup issue ( SQL authentication) fixed.  ").AppendLine().AppendLine()
        strChangeLog.Append("31.Fix - rbclient  interface displays '.rbsql ' file").AppendLine().AppendLine()
        strChangeLog.Append("32.Fix - Issues with the 'Resume'  backup fixed.").AppendLine().AppendLine()
        strChangeLog.Append("33.Fix - Fixed rare cases of  ' Disaster recovery 'failure to transfer file fixed.").AppendLine().AppendLine()
        strChangeLog.Append("34.Fix - Rare cases of Hyper-v Plug-in missing in the client fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("35.Fix - fixed issues with transfer module.").AppendLine().AppendLine()
        strChangeLog.Append("36.Fix - Issues with the 'Resume'  backup fixed.").AppendLine().AppendLine()
        ' Item 37 ends the Client list. The Server heading comes next with one blank line between
        ' them.
        strChangeLog.Append("37.Fix – Failure to run client scheduled job,  after windows security path update fixed.").AppendLine().AppendLine()

        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        ' The short dash rule directly under a component heading works as its underline. It is a
        ' separate literal and has to be kept next to its heading when blocks are rearranged.
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Server items in this release use a hyphen or an en dash after the label and run from 1
        ' to 5.
        strChangeLog.Append("1.Fix - Rare cases of RBS Manager (Monitor) screen displaying  special characters fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("2.Fix- rbsinstallersettings.exe design issue fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix – Incorrect version number and original file size displayed in RBS Manager during the backup fixed").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix – Issues with RBS Manager Import fixed.  ").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix -  Fixed issues with RBS Server reports ").AppendLine().AppendLine()
        ' The web manager heading follows the last Server entry with only that entry's blank line
        ' above it, and takes its own short rule on the next line.
        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1.Fix  - Date/ Time format issue with Web manager  report fixed. ").AppendLine().AppendLine().AppendLine().AppendLine()


        'For next history
        strChangeLog.Append("Change Log for Release 11.16.5::").AppendLine().AppendLine()

        ' One blank line separates the header and this rule, because the header literal ends with
        ' two AppendLine calls.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The Client list in this release runs from 1 to 16.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("1.New: Added new registration type (Computer Name) in Registration wizard.").AppendLine().AppendLine()
        strChangeLog.Append("2.New: Updates status in UI while using Bit backup on large file processing").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix: Backup hangs while trying to backup specific file/corrupt file from mapped drive (source was a Mac/Linux file).").AppendLine().AppendLine()
        ' The two timestamps named here are words in the text. No date or time value is formatted
        ' by this method.
        strChangeLog.Append("4.Fix: Session start and session complete timestamps in the %session$info.ini are both the start time.").AppendLine().AppendLine()
        ' This is a plain literal, not an interpolated one, so the "%" and "$" in the file name
        ' print as they stand.
        strChangeLog.Append("5.Fix: Rare cases of  %session$info.ini not transferring to server – intermittent failure.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix: Temp space exceeded message added on UI").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix: The entire backup catalog (base file) was transferred to server rather than just a patch.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix: On Rare occasions rbclient.exe not closing when the checkbox on the ZalroVel dialog box is  checked.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix: The embedded character in a filename from a mapped drive stalling the backup for Bit backup(patch fails).").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix: Elapsed time stopped during Sync Process in ZalroVel UI.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix: NG Client now shows Sync Process/Catalog update on UI.").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix: NG Client – Unnecessarily scanning Excluded files.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix: DR Failing on TDES Encryption method.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix: DR Failing while we use hex Key.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix: Restore Log Menu in disabled state even though Restore Logs are found in Simple Interface.").AppendLine().AppendLine()
        ' Item 16 ends the Client list.
        strChangeLog.Append("16.Fix: Backup stalling while backing up locked files.").AppendLine().AppendLine()

        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1.Fix: Backup successful status not showing in RBS Server notification log , though there Is a Successful  Backup.").AppendLine().AppendLine()

        ' This web manager heading is written as one word, matching the heading in the release
        ' above.
        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Two spaces follow the colon in both web manager entries of this release.
        strChangeLog.Append("1.Fix:  Multitenant client installer not working from Web Manager.").AppendLine().AppendLine()
        strChangeLog.Append("2.Fix:  Endpoint not updating properly when created from Web Manager - SQL DB.").AppendLine().AppendLine().AppendLine().AppendLine()


        'next history
        strChangeLog.Append("Change Log for Release 11.16.003::").AppendLine().AppendLine()
        ' The header, rule and heading of this release sit on consecutive source lines, while
        ' other releases leave blank source lines between them. Source spacing makes no
        ' difference. Only the AppendLine calls decide the output.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        ' The Client list of this release is numbered from 1 to 65, the longest list in the
        ' method.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' The first entries put no space after the colon. From item 5 a space comes before the
        ' colon instead. Both forms print as typed.
        strChangeLog.Append("1.New:SQL plugin added to new backup engine").AppendLine().AppendLine()
        strChangeLog.Append("2.New:More advanced real-time messages added to backup progress window").AppendLine().AppendLine()
        strChangeLog.Append("3.New:Local backup module updated to be faster with reduced working folder size").AppendLine().AppendLine()
        strChangeLog.Append("4.New:Full Image Backup engine updated to make VHD files mountable directly").AppendLine().AppendLine()
        strChangeLog.Append("5.New :Log Purge module added to purge backup logs.").AppendLine().AppendLine()
        strChangeLog.Append("6.New :Smart errors added to log to identify drive status at the time of backup.").AppendLine().AppendLine()
        ' The count in this entry is text only.
        strChangeLog.Append("7.New :New scan engine added to handle long file names (combined folder/file path greater than 256 characters).").AppendLine().AppendLine()
        strChangeLog.Append("8.New :More smart errors added to backup audit log for each module (scan, prepare and transfer)").AppendLine().AppendLine()
        strChangeLog.Append("9.New :Bit Backup can now handle filenames greater than 256 characters").AppendLine().AppendLine()
        strChangeLog.Append("10.New :Restore module has been updated to handle long file names, especially in cases of a restore to original location").AppendLine().AppendLine()
        strChangeLog.Append("11.New :Update made to backup engine to stop the backup in case of drive missing (source drive or destination drive)").AppendLine().AppendLine()
        strChangeLog.Append("12.New :Smart error messages added in case of abnormal termination of backups").AppendLine().AppendLine()
        ' The parenthesised list of names is plain text, and none of the names is interpreted.
        strChangeLog.Append("13.Fix :SQL plugin will now automatically hide all system databases (Tempdb, master, RBackup)").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix:Exclusions are now more visible when using Simple Interface").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix:Rare Copy to disk issue when using Simple Interface fixed").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix:Post-backup issues in purging working files (temp folder, transaction DB files) fixed").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix:Fixed issues with backup closure module, especially when no files qualified for backup").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix:Transfer issues in Windows 10 fixed").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix:Timeout issues while loading more than 100 mailboxes fixed").AppendLine().AppendLine()
        strChangeLog.Append("20.Fix:Endpoint automatic updates when using latest backup engine fixed").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix:Updates made to simple interface to prompt for copy to disk location").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix: Updates made to VSS module and also more smart errors added to logs.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix: Copy to Disk sometimes halting when using a disk with slow read/write speed fixed").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix: Rare cases of duplicate backup log creation fixed").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix: File transfer verify protocol updated").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix: Rare cases of decompress issues in disaster recovery").AppendLine().AppendLine()
        strChangeLog.Append("27.Fix: Fixed issues with 'Tempspace threshold' in latest backup engine").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix: Validation issues fixed with new restore interface").AppendLine().AppendLine()
        strChangeLog.Append("29.Fix: Rare restore issues from the Endpoint fixed").AppendLine().AppendLine()
        strChangeLog.Append("30.Fix: Prepare module updated in the latest backup engine to handle modified date/time").AppendLine().AppendLine()
        strChangeLog.Append("31.Fix: Updates made to handle large file restores more efficiently").AppendLine().AppendLine()
        strChangeLog.Append("32.Fix: Temp (working cache) folders/ files are deleted in real-time, in order").AppendLine().AppendLine()
        strChangeLog.Append("33.Fix: Smart errors added for 'No encryption' and 'No compression' file backups").AppendLine().AppendLine()
        strChangeLog.Append("34.Fix: Fixed issues with instance load with SQL plugin").AppendLine().AppendLine()
        strChangeLog.Append("35.Fix: Issues with Endpoint SQL conversion tool fixed").AppendLine().AppendLine()
        strChangeLog.Append("36.Fix: Endpoint backup task created in Windows Task Scheduler now requires a password if running under an account without administrator privileges").AppendLine().AppendLine()
        strChangeLog.Append("37.Fix: Issues with 'Delete Files from Server' fixed").AppendLine().AppendLine()
        strChangeLog.Append("38.Fix: UI issues with restore interface when using date search fixed").AppendLine().AppendLine()
        strChangeLog.Append("39.Fix: Rare cases of scan model failure when the entire root drive is selected for backup").AppendLine().AppendLine()
        strChangeLog.Append("40.Fix: UI issues during file selection in the Advanced Interface fixed").AppendLine().AppendLine()
        strChangeLog.Append("41.Fix: Latest backup engine now supports 'Log out and shut down' post-backup").AppendLine().AppendLine()
        strChangeLog.Append("42.Fix: Issue with printing encryption key fixed").AppendLine().AppendLine()
        strChangeLog.Append("43.Fix: Latest backup engine session issues fixed (suspended, quota exceeded, trial expired)").AppendLine().AppendLine()
        strChangeLog.Append("44.Fix: Rare cases of CDB deadlock issues with copy to disk fixed").AppendLine().AppendLine()
        strChangeLog.Append("45.Fix: Backup progress looping especially with very large backups fixed").AppendLine().AppendLine()
        strChangeLog.Append("46.Fix: SQL Plugin - Provider Name error in 32-bit SQL Server fixed").AppendLine().AppendLine()
        strChangeLog.Append("47.Fix: Issues with pause button fixed").AppendLine().AppendLine()
        strChangeLog.Append("48.Fix: Fixed WARN: File doesn't exist in temp location error on SQL endpoints").AppendLine().AppendLine()
        strChangeLog.Append("49.Fix: Fixed scheduled backup issues with error code 530").AppendLine().AppendLine()
        strChangeLog.Append("50.Fix: SQL Plugin icon from left pane failed to select databases").AppendLine().AppendLine()
        strChangeLog.Append("51.Fix: Empty files skipped during incremental backup / VSS 0 file size issue").AppendLine().AppendLine()
        ' This entry has an en dash after its opening phrase, while the next entry has a hyphen in
        ' the same place.
        strChangeLog.Append("52.Fix: Restore Issue – While restoring SQL Plugin files using BitBackup with TDES encryption method").AppendLine().AppendLine()
        strChangeLog.Append("53.Fix: Restore Issue - patch file and recent base file not restored properly for SQL Clients").AppendLine().AppendLine()
        ' The digit in this entry is part of the description.
        strChangeLog.Append("54.Fix: SubFolder issue - Create 5 digit folder name fixed").AppendLine().AppendLine()
        strChangeLog.Append("55.Fix: Updated log level for latest endpoint").AppendLine().AppendLine()
        strChangeLog.Append("56.Fix: Exchange Server '429ActiveX component can't create object' issue fixed").AppendLine().AppendLine()
        strChangeLog.Append("57.Fix: Issues with Hyper-V backup set fixed").AppendLine().AppendLine()
        strChangeLog.Append("58.Fix: Issues with SQL timeout on endpoint backend fixed").AppendLine().AppendLine()
        strChangeLog.Append("59.Fix: Fixed backup failure due to 'Free space threshold exceeded' error").AppendLine().AppendLine()
        strChangeLog.Append("60.Fix: Backup failure due to file permissions fixed (system account permissions)").AppendLine().AppendLine()
        strChangeLog.Append("61.Fix: Backup duration mismatch in UI fixed").AppendLine().AppendLine()
        strChangeLog.Append("62.Fix: Catalogue permission issue 'Error code 527' fixed").AppendLine().AppendLine()
        strChangeLog.Append("63.Fix: Rare case of Advanced interface crashing fixed").AppendLine().AppendLine()
        strChangeLog.Append("64.Fix: Fixed MaxFileSize issues").AppendLine().AppendLine()
        ' Item 65 ends the Client list. The two blank source lines after it add nothing to the
        ' output.
        strChangeLog.Append("65.Fix: Copy to Disk changes to Server on resuming backup").AppendLine().AppendLine()


        ' The Server list restarts at 1 and runs to 20.
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1.Fix - Registration wizard runs with out enable from RBS Server.").AppendLine().AppendLine()
        strChangeLog.Append("2.Fix - Enotify - Partial Backup Subject issue.").AppendLine().AppendLine()
        strChangeLog.Append("3.Fix - Email notifications mismatch fixed.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix - License Issue - Activation Failed.").AppendLine().AppendLine()
        ' The port number in this entry is text only.
        strChangeLog.Append("5.Fix - Data Port not accepting more than 29100 in RBS Manager (installer settings).").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix - Restore(Server) - Long path issue - creates temp folder in redirect location.").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix - session reports shows two times in RBS Manager.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix - Registration Wizard issues fixed in both Endpoint and Server").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix - Issues with RBS Monitor fixed").AppendLine().AppendLine()
        ' From item 10 the label has no space before its hyphen, and from item 12 it ends in a
        ' colon. Each literal sets its own form.
        strChangeLog.Append("10.Fix- Issue where subject line is not updated correctly in Partial backup notification fixed").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix- RBS Server installer occasionally resetting data port range fixed").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix: Removed all debug warning messages from RBS Server and monitor window").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix: Server-side restore module updated to handle redirected restore of long filenames").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix: Rare cases of decompress issues in disaster recovery").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix: Rare deadlock issues with RBS Server (especially under max load) fixed").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix: Incorrect endpoint backup reports fixed").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix: Disk Restore Utility - Backup set pulldown configuration doesn't work").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix: Failed Backup Notification for RBS Manager and Web Manager").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix: Endpoint names sometimes did not display in RBS Monitor").AppendLine().AppendLine()
        ' Item 20 carries the "New" label, after nineteen entries with the other label.
        strChangeLog.Append("20.New - RBS Server installer automatically updates the Windows firewall settings").AppendLine().AppendLine()

        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The web manager list of this release has three items, each labelled "New".
        strChangeLog.Append("1.New: You can now configure the Web Manager to use DNS from the Setup page.").AppendLine().AppendLine()
        strChangeLog.Append("2.New: You can purge all old endpoint installers from the Web Manager's Setup page.").AppendLine().AppendLine()
        strChangeLog.Append("3.New: Visual indicators added to Web Manager to display for user and storage status").AppendLine().AppendLine().AppendLine().AppendLine()

        ' Here the header and rule are adjacent in the source. The output still shows one blank
        ' line between them, which comes from the header's two AppendLine calls.
        strChangeLog.Append("Change Log for Release 11.16.000::").AppendLine().AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' Here a dash rule follows the component heading as well as the release header. As a
        ' result the client list sits under two rules.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        ' The Client list of this release runs from 1 to 46. This release has no Server or web
        ' manager part, so it ends after item 46.
        strChangeLog.Append("1.Fix : Open file backup failed on 32 bit machines.").AppendLine().AppendLine()
        strChangeLog.Append("2.Fix : Backup progress failed with No Encryption/ No compression option.").AppendLine().AppendLine()
        ' Many entries in this list put a bracketed reference code after the label. The brackets
        ' and the code are ordinary text.
        strChangeLog.Append("3.Fix : [ATV-360-63883] Support for disablefirstfull in NG/Client.").AppendLine().AppendLine()
        strChangeLog.Append("4.Fix : [HQX-199-30508] Consolidation of Log files.").AppendLine().AppendLine()
        strChangeLog.Append("5.Fix : [CDI-758-27501] RBS Server does not properly handle multiple NIC Servers.").AppendLine().AppendLine()
        ' Inside the brackets some codes also carry a priority word. It is part of the same text.
        strChangeLog.Append("6.Fix : [LNF-497-56423 P1] Failure to Resume in-Progress file transfer of large file (critical).").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix : [PDB-415-59680] - Image Backup - Disk Space Calculation when Skip Free Space option selected.").AppendLine().AppendLine()
        ' The gap after the bracketed code is a tab character inside the literal. Its width
        ' depends on the viewer, unlike the spaces used in the neighbouring entries.
        strChangeLog.Append("8.Fix : [MNJ-747-63670]	 Connection Timeout/Retry Support For Full Image Backup.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix : [TGL-100-76079] Failure to update Exception Counter in %session$info.ini.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix : [BPR-703-77480] NGClient/SQL does not honor Maximum Transfer Speed Settings.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix : [VKS-184-80886]	P1 - Stress Test 32-bit Workstation - Program Stops Transferring Files..").AppendLine().AppendLine()
        ' Here the closing bracket comes after a tab and the priority word, so the bracketed span
        ' is wider than in the other entries. The literal prints as typed.
        strChangeLog.Append("12.Fix : [GOM-934-69640	P3] - Closing Program Down After Backup..").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix : [QYU-681-73718]  Backup Stalls mid-Job - Possible VSS/queueing issue.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix : [AHR-505-35655]	P1 - NGclient Scans Folders Which Are Excluded..").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix : [SLL-631-94082] Cancel Button in NGClient/SQL doesn't seem to ever work.").AppendLine().AppendLine()
        strChangeLog.Append("16.Fix : [SUW-782-94220] P1 - Disaster Recovery of account created b4 11.11 FAILS.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix : [UTW-157-21406]  - Security of Encryption Key.").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix : [GRH-914-32381] - Scan engine fails to accurate count files on ultra large backup..").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix : [CSX-142-95160] – NGClient incorrectly follows/processes Directory Junctions/Links..").AppendLine().AppendLine()
        ' Two sentences share this literal, joined by a period. From this item the reference codes
        ' are missing or appear without brackets.
        strChangeLog.Append("20.Fix : NGClient – Scan Module – Logged scanned files info. Logged total files scanned info which included skipped file count.(for incremental backups).").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix : Incremental – Second time backup, creates more temp dbs. Handled it properly in NGClient scan module.").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix : NGClient – Scan Module Speed up integration & testing.  Integrated scan module performance tuning module to latest code.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix : NGClient – Excluded files backed up issue. If excluded folder contains multiple sub folders, its failed in some cases.").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix : Restore – Date validation issue while loading a interface. Null or empty value in StartTimeStamp column of BackupAudit table caused the issue, its validated now.").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix : Bit Backup – Session Quota. Handled properly SessionQuota for bitbackup.").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix : NGClient – Cancel Backup. Validation changes in Cancel backup done.Temporary databases are removed when the user clicks Cancel backup button.").AppendLine().AppendLine()
        ' The reference code appears here without brackets, and three sentences describe two
        ' registry keys. The quoted key names are text only.
        strChangeLog.Append("27.Fix : HOY-582-78669 P2 – SubFolderLimit registry value not honored by NGClient.  Creating sub folders based on registry key 'SubFolderLimit', fixed.  Creating sub folders for bitbackup based on registry key BitBackupFolderLimit, fixed.").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix : ZXK-188-11247 MaxFileSize not honored in NGClient/SQL.  Validation issue, handled properly.").AppendLine().AppendLine()
        strChangeLog.Append("29.Fix : BQG-685-85719 StoreNameChar not honored in NGClient/SQL. Validation issue, handled properly.").AppendLine().AppendLine()
        strChangeLog.Append("30.Fix : NG Client is sending all the log files to Server.").AppendLine().AppendLine()
        ' The quoted error text ends with a period in mid-sentence, and the entry carries on after
        ' it. The whole line is one literal.
        strChangeLog.Append("31.Fix : Failed to establish connection to the server, Error: Value cannot be null. in Transfer Module.").AppendLine().AppendLine()
        ' The status number in this entry is text. Nothing here sends or checks a request.
        strChangeLog.Append("32.Fix : The request failed with HTTP status 417: Expectation failed. (Activate License).").AppendLine().AppendLine()
        strChangeLog.Append("33.Fix : [CDV-718-17231] - Reliable File Transfer Protocol - VerifyFileinServer option ignored .").AppendLine().AppendLine()
        strChangeLog.Append("34.Fix : Send Diagnostics failed in Client and Server side.").AppendLine().AppendLine()
        ' The parenthesised rate is part of the description.
        strChangeLog.Append("35.Fix : In rbClient Handles are increasing(4 handles per second) while backup is running.").AppendLine().AppendLine()
        strChangeLog.Append("36.Fix : [CLU-289-32151]: P3 - Use of View Logs function in Advanced Client/NG.").AppendLine().AppendLine()
        strChangeLog.Append("37.Fix : [EMJ-353-20710]: P2 - File/Folder Warning Messages Missing from NGClient.").AppendLine().AppendLine()
        strChangeLog.Append("38.Fix : [FRP-980-76425]: P1 - SQL/AdvancedClient - Run Copy to Disk Option disabled.").AppendLine().AppendLine()
        strChangeLog.Append("39.Fix : Copy to Clipboard option in Simple interface..").AppendLine().AppendLine()
        strChangeLog.Append("40.Fix : [NZE-214-34730] - Copy to Disk Run once option in NG Client.").AppendLine().AppendLine()
        strChangeLog.Append("41.Fix : [TPZ-494-98241]  - Autoselect Edits (user defined types) are not properly displayed.").AppendLine().AppendLine()
        strChangeLog.Append("42.Fix : [CNK-653-82885] - RBSUtility for correct switches update in Registry.").AppendLine().AppendLine()
        strChangeLog.Append("43.Fix : [JAK-498-82176] - Admin Mode - OK button on control does not work NGclient/SQL Ticket.").AppendLine().AppendLine()
        strChangeLog.Append("44.Fix : [XBV-126-63017] - Catalog Synchronize/Update throw program exceptions, fails.").AppendLine().AppendLine()
        strChangeLog.Append("45.Fix : [CLP-865-60473] - P2 - Delay in Preparing Files before Transferring (Performance).").AppendLine().AppendLine()
        strChangeLog.Append("46.Fix : [YCM-459-38671] -  P1 - DR with SQL Engine Fail.").AppendLine().AppendLine().AppendLine().AppendLine()

        'next history
        strChangeLog.Append("Change Log for Release 11.15.002::").AppendLine().AppendLine()

        ' As in the release above, this release has one rule under the header and a second rule
        ' under the Client heading.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        ' Items 1 to 5 are labelled "New", and the rest of the list carries the other label.
        strChangeLog.Append("1.New : Updates made to new scan module to speed up scan process.").AppendLine().AppendLine()
        strChangeLog.Append("2.New : Backup.mdb file size check added.").AppendLine().AppendLine()
        strChangeLog.Append("3.New : Backup window/session quota added to latest client.").AppendLine().AppendLine()
        strChangeLog.Append("4.New : Attempt window and backup window added to latest version.").AppendLine().AppendLine()
        strChangeLog.Append("5.New : Added multiple level debugging logs.").AppendLine().AppendLine()
        strChangeLog.Append("6.Fix : Rare cases of endpoint upgrade settings reset issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("7.Fix : Issues with incremental backups of certain filenames containing single quotes fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8.Fix : Path not found exception during preparation fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9.Fix : Scanning issues fixed.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix : Issues with Store name char fixed.").AppendLine().AppendLine()
        strChangeLog.Append("11.Fix : File exclusions issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix : MaxFileSizeLimit issues fixed.").AppendLine().AppendLine()
        strChangeLog.Append("13.Fix : Default to the new restore interface on client with SQL backend.").AppendLine().AppendLine()
        strChangeLog.Append("14.Fix : Backup stopped due to ID mismatch in tempdb.").AppendLine().AppendLine()
        strChangeLog.Append("15.Fix : Failed to prepare BitBackup issue fixed.").AppendLine().AppendLine()
        ' The quoted error text is part of the sentence. It is not a message raised by this
        ' method.
        strChangeLog.Append("16.Fix : Rare cases of encryption failure fixed. The error reported is Path cannot be Null or White space.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix : Issues with client compression module fixed.").AppendLine().AppendLine()
        ' This entry names a .NET overflow message as text. Nothing in this method converts
        ' numbers.
        strChangeLog.Append("18.Fix : Value was either too large or too small for an Int32.").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix : Temp space threshold validation issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("20.Fix : DB dead lock during large backup fixed.").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix : Free space threshold issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("22.Fix : Issues with multiple RBS Server IP location fixed.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix : Backup stuck due to ID mismatch in tempdb.").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix : Issues with Resume and Pause fixed.").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix : RCDID process for Resume Backup.").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        strChangeLog.Append("26.Fix : Issues with BitBackup threshold fixed.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fix:RBS Server installer issue fixed.").AppendLine().AppendLine()
        ' Item 2 ends the Server list.
        strChangeLog.Append("2.Fix: Rare cases of RBS Manager settings reset fixed.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1.New:Endpoint logs option in Web Manager.").AppendLine().AppendLine().AppendLine().AppendLine()

        strChangeLog.Append("Change Log for Release 11.15.000::").AppendLine().AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' A second rule under the Client heading repeats the layout of the two releases above.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        ' The Client list runs from 1 to 53. Items 1 to 14 are labelled "New", and items 15 onward
        ' carry the other label.
        strChangeLog.Append("1.New : Client can now support Exchange 2016").AppendLine().AppendLine()
        strChangeLog.Append("2.New : Client can now support latest versions of Hyper V.").AppendLine().AppendLine()
        strChangeLog.Append("3.New : Latest Backup engine supports all languages ( Files names and operating systems). Simple interface is customizable to all display all languages.").AppendLine().AppendLine()
        strChangeLog.Append("4.New : You can throttle the client bandwidth from ( Client - options preferences )").AppendLine().AppendLine()
        ' Because VB has no backslash escapes, each "\\" in this literal reaches the output as two
        ' backslashes. The registry paths in other entries use single backslashes and print with
        ' one.
        strChangeLog.Append("5.New : You can now customize the client  restore  'Retry'  by adding a new registry key, you can increase retry count for downloading large files in case of slow bandwidth.Registry Key setting:  'Software\\FennoVik, Inc.\\QuadaVio\\Settings' Defaultvalue:  'DownloadRetryCount' = 5.").AppendLine().AppendLine()
        strChangeLog.Append("6.New : New automated  pre backup scripts added to exchange plug-in backups to avoid backup failures.").AppendLine().AppendLine()
        strChangeLog.Append("7.New : Enhanced backup modules to  handle open files in case of VSS failure.").AppendLine().AppendLine()
        strChangeLog.Append("8.New :  At the time of restore if the client fails to create a long file/folder path, it will restore  files with out folder structure.").AppendLine().AppendLine()
        strChangeLog.Append("9.New : Incremental backups even in 'Archive bit' mode,  can pick the new files added to the backup folders.").AppendLine().AppendLine()
        ' Item 10 continues on the three tab-indented lines that follow. Each has two AppendLine
        ' calls, so the four lines print as separate paragraphs with blank lines between them.
        strChangeLog.Append("10.New :  By default the log size threshold is set to 50 MB, you can control the log size by changing the threshold values.").AppendLine().AppendLine()
        ' This line and the two after it begin with a tab character. The tab is what indents them
        ' under item 10 in the output.
        strChangeLog.Append("	HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings  - ' Log Size   100'").AppendLine().AppendLine()
        ' This line ends with a comma. The note that follows is a separate literal and a separate
        ' paragraph.
        strChangeLog.Append("	You can set the client in debug mode with 'Dlog' registry key. 'DLog' is set to 'True',").AppendLine().AppendLine()
        ' This note closes the block that belongs to item 10. Item 11 follows.
        strChangeLog.Append("	Note:  ' Dlog is most advanced debugging  mode', it's  not recommended to set it, unless you are asked to do so by RBS Tech.").AppendLine().AppendLine()
        strChangeLog.Append("11.New - Added new 'Restore all' option for a quick full restore. You can do complete backup set restore  using this option, without having to wait for the files to load  up").AppendLine().AppendLine()
        ' Item 12 has two spaces before the word after its label. Its registry line and its note
        ' follow as indented literals.
        strChangeLog.Append("12.New  Beta : Added new restore interface for large files restore, You change over to new restore interface  by setting the 'Switch Restore' value to '2'.").AppendLine().AppendLine()
        ' This line is indented by two spaces and a period, so it does not line up with the
        ' three-space indent of the note below it.
        strChangeLog.Append("  .HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings - SwitchRestore - value '2'").AppendLine().AppendLine()
        ' The note is indented by three spaces. Nothing aligns these lines except the spaces
        ' inside each literal.
        strChangeLog.Append("   Note: Beta works only for flat files, not for plug-in. Works only for clients with clients with SQL backend.").AppendLine().AppendLine()
        ' Item 13 continues on three indented lines. The first two start with a tab and the last
        ' with three spaces.
        strChangeLog.Append("13.New - Beta :  Server Purge - You can set the RBS Server to purge files locally from the root directory  once the client backup and synchronization  completes. You can set the client to invoke server side purge by setting the following registry key.").AppendLine().AppendLine()
        strChangeLog.Append("	OverrideServerPurge' under 'HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings'").AppendLine().AppendLine()
        strChangeLog.Append("	The possible values for this Key is 'True'/'False'. Default value is 'False'").AppendLine().AppendLine()
        ' This literal holds two sentences of explanation joined with no space after the period.
        ' All of it prints as one line.
        strChangeLog.Append("   Client creates a purge.ini with list of files and folders that needs to be purged and passed on to RBS Server. RBS Server validates the purge.ini and purges the files accordingly.This is very helpful for clients with large amount and  size of data in the RBS Root directory.").AppendLine().AppendLine()
        strChangeLog.Append("14.New : Latest Backup engine supports all languages ( Files names and operating systems). Simple interface is customizable to all display all languages. ").AppendLine().AppendLine()
        ' From item 15 onward the label is followed by a hyphen.
        strChangeLog.Append("15.Fix - Temp Path and Bit Backup Path Prompt issues with installer ( Web manager ) fixed.").AppendLine().AppendLine()
        ' Inside the single-quoted error text, a second pair of single quotes surrounds the
        ' number. Single quotes nest freely because VB treats them as ordinary characters.
        strChangeLog.Append("16.Fix - Fixed rare cases Disaster Recovery failure with 'Run-time Error '53'' errors fixed.").AppendLine().AppendLine()
        strChangeLog.Append("17.Fix - Application throws error on session log after the installation.").AppendLine().AppendLine()
        strChangeLog.Append("18.Fix - Rare cases of backup error 'Error on Sync Catalog' Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("19.Fix - Rbclient SQL Server transaction time out fixed").AppendLine().AppendLine()
        strChangeLog.Append("20.Fix - Backup progress error ' Incorrect syntax near WHERE clause' Fixed").AppendLine().AppendLine()
        strChangeLog.Append("21.Fix - Backup error in updating the file name, especially with file/folder path above 256Char fixed.").AppendLine().AppendLine()
        ' The bracketed message and the dotted name at the end of this entry are plain text. The
        ' dotted name is not resolved as code.
        strChangeLog.Append("22.Fix - Fixed the backup progress issues, especially  client stuck up on a  infinite loop with permission errors '[File which don’t have permission is not backup by rbclient]' frmBackupSet.BCVssOpenFilesProcess.").AppendLine().AppendLine()
        strChangeLog.Append("23.Fix - Restore interface 'OutOfMemoryException' error especially  handing large files fixed.").AppendLine().AppendLine()
        strChangeLog.Append("24.Fix - Issues with incremental backups (File selection method - Modified Date/time ) with client SQL backend fixed.").AppendLine().AppendLine()
        strChangeLog.Append("25.Fix - Fixed issues in backing up Unicode files").AppendLine().AppendLine()
        strChangeLog.Append("26.Fix - Rare Restore issues ( Particular encryption keys)  with AES 256 & Blowfish encryption methods, fixed").AppendLine().AppendLine()
        strChangeLog.Append("27.Fix -  Issues with SQL pluign auto include DB fixed.").AppendLine().AppendLine()
        strChangeLog.Append("28.Fix - Rare issues with inc backups with SQL plug-in fixed.").AppendLine().AppendLine()
        strChangeLog.Append("29.Fix - Rare cases of DR key failure fixed.").AppendLine().AppendLine()
        strChangeLog.Append("30.Fix - Exchange pst restore ( Especially large mail box)issues fixed.").AppendLine().AppendLine()
        strChangeLog.Append("31.Fix - Fixed backup and restore issues with file/ folder name above 256 char.").AppendLine().AppendLine()
        strChangeLog.Append("32.Fix - rbclient client '7Error code : Excp 13' error fixed,").AppendLine().AppendLine()
        strChangeLog.Append("33.Fix  - Exchange automation scripts for assign roles").AppendLine().AppendLine()
        strChangeLog.Append("34.Fix - Fixed issues with restore interface missing some mailbox.").AppendLine().AppendLine()
        strChangeLog.Append("35.Fix - Rare cases of quadavio client not responding mode ( Especially with plug-in backups ) fixed.").AppendLine().AppendLine()
        strChangeLog.Append("36.Fix - Rare cases of Disaster recovery issues fixed ( Dll registration  issues, manual over ride options).").AppendLine().AppendLine()
        strChangeLog.Append("37.Fix - Simple interface can now handle all unique code characters.").AppendLine().AppendLine()
        strChangeLog.Append("38.Fix - Rare case of incorrect file and size count issues fixed. Also fixed the incorrect issues reported in session info and Backup log").AppendLine().AppendLine()
        strChangeLog.Append("39.Fix - Issues with rbclient Resume backups fixed ( case of unexpected backup termination).").AppendLine().AppendLine()
        strChangeLog.Append("40.Fix - Rare cases of Incremental backup issues with file  Time Stamp  ( dd/mm/yy) fixed. Especially with client ( SQL backend).").AppendLine().AppendLine()
        strChangeLog.Append("41.Fix -  Fixed issues adding  new auto select file extensions with rbclient ( SQL backend).").AppendLine().AppendLine()
        strChangeLog.Append("42.Fix - Fixed issues in creating backup job with simple interface fixed.").AppendLine().AppendLine()
        strChangeLog.Append("43.Fix - Issues in restoring SQL DB with SQL Authentication fixed.").AppendLine().AppendLine()
        strChangeLog.Append("44.Fix -  Removed the command window popup at the time of client installation.").AppendLine().AppendLine()
        strChangeLog.Append("45.Fix - Rbclient Multiple instance issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("46.Fix - Full image backup missed notification issue fixed.").AppendLine().AppendLine()
        strChangeLog.Append("47.Fix - Fixed Copy to Disk Run once option in Rbclient.").AppendLine().AppendLine()
        strChangeLog.Append("48.Fix - Fixed duplicates issues while  including files and folders from rbclient").AppendLine().AppendLine()
        strChangeLog.Append("49.Fix - Fixed issue loading client after new registration.").AppendLine().AppendLine()
        strChangeLog.Append("50.Fix - Fixed issues with new client registration.").AppendLine().AppendLine()
        strChangeLog.Append("51.Fix -Fixed issues in displaying the client DB details.").AppendLine().AppendLine()
        strChangeLog.Append("52.Fix - Fixed issues with 'Delete files from Server' option.").AppendLine().AppendLine()
        ' Item 53 ends the Client list. The Server heading follows after one blank line.
        strChangeLog.Append("53.Fix - Installer issues with windows 10 fixed.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' In this Server list items 1 to 9 have a space after the period and items 10 onward have
        ' none. "1. " and "10." are both three characters wide, so the text after the label starts
        ' at the same column for one-digit and two-digit numbers.
        strChangeLog.Append("1. New - You can now remotely throttle client bandwidth from Remote Manage window ( RBS manager/ Web Manager)").AppendLine().AppendLine()
        ' Item 2 is followed by an indented line holding menu steps and a registry key. That line
        ' has its own two AppendLine calls.
        strChangeLog.Append("2. New -  You can set the RBS Server to over Account group authentication . Once you over ride the Account group authentication, you can change the clients account group without having to change the client side settings").AppendLine().AppendLine()
        strChangeLog.Append("   RBS Manager - Tools - Properties - Manager preferences - check ' Groups over ride'.Create a registry key 'OverrideAGroup' and set it to 'True'").AppendLine().AppendLine()
        strChangeLog.Append("3. New -  New launch pad added").AppendLine().AppendLine()
        strChangeLog.Append("4. New - RBS Server Backend info can be found from RBS Manager/ Web manager ( Help- About).").AppendLine().AppendLine()
        strChangeLog.Append("5. New - Automated sanity check added to client reports ( RBS Manager/ Web manager).").AppendLine().AppendLine()
        strChangeLog.Append("6. Fix - Rare cases of RBS Manager restore files failure fixed.").AppendLine().AppendLine()
        strChangeLog.Append("7. Fix - RBS Manager files restore issues ' System out of memory exception' fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8. Fix - Email notifications mismatch fixed.").AppendLine().AppendLine()
        strChangeLog.Append("9. Fix - Fixed issues with RBS Manager endpoint import option.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix - Changes made to RBS Manager to synchronize with Web manager.").AppendLine().AppendLine()
        ' Item 11 ends the Server list.
        strChangeLog.Append("11.Fix - Incorrect end point reports fixed.").AppendLine().AppendLine()

        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The web manager list uses the same three-character label width as the Server list above:
        ' "1. " for one digit and "10." for two.
        strChangeLog.Append("1. New - You can now find the RBS Server backend details from web manager.").AppendLine().AppendLine()
        strChangeLog.Append("2. New -  Web Manager now automatically checks the Disk storage report and compares with the actual  disk utilization and runs a sanity check.").AppendLine().AppendLine()
        strChangeLog.Append("3. New - You can now throttle the client bandwidth remotely from Web manager.").AppendLine().AppendLine()
        strChangeLog.Append("4. Fix - Issues in creating a Generic client installer fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5. Fix - Fixed issues with Endpoint signup ( Other country/ State ).").AppendLine().AppendLine()
        strChangeLog.Append("6. Fix - Fixed Validation issue in Quota report.").AppendLine().AppendLine()
        strChangeLog.Append("7. Fix - Rare cases of issues with Web manager summary details Fixed.").AppendLine().AppendLine()
        strChangeLog.Append("8. Fix - Fixed issues in viewing missed backup logs .").AppendLine().AppendLine()
        strChangeLog.Append("9. Fix - Issues with Executive summary report fixed.").AppendLine().AppendLine()
        strChangeLog.Append("10.Fix - Wrong frequency in Summary Details Report fixed.").AppendLine().AppendLine()
        strChangeLog.Append("12.Fix - Executive summary default frequency is set to 24 hours.").AppendLine().AppendLine().AppendLine().AppendLine()


        'for next history
        strChangeLog.Append("Change Log for Release 11.12.002 - Not released::").AppendLine().AppendLine()

        ' The words after the version in the header above are plain text. This method appends
        ' every release without any condition, so this block always appears in the output like the
        ' others.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        ' The Client heading is followed by a long rule, as in the two releases above.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        ' The number and the text of each item in this list are separated by a tab character
        ' inside the literal, not by spaces.
        strChangeLog.Append("1.	Bug Fix - Temp Path and BitBackup Path Prompt not working from webmanager client installer").AppendLine().AppendLine()
        ' Items 1 to 9 put a tab between the number and the text. From item 10 the tab is gone and
        ' the text follows the period directly.
        strChangeLog.Append("2.	Change Request – Added a new option in Bandwidth (Bits/sec) size").AppendLine().AppendLine()
        ' These lines end with a single AppendLine, so the three literals that follow print as
        ' continuation lines of item 3 with no blank lines between them. The blank line after the
        ' item comes from the second AppendLine on the last of them.
        strChangeLog.Append("3.	Change Request - Added new registry key for increase retry count for downloading file - ").AppendLine()
        ' These continuation lines begin with three spaces. With tab stops every 8 columns, the
        ' item text above starts at column 8 while these lines start at column 3, so the two do
        ' not line up.
        strChangeLog.Append("   CalbeZo.dll DownloadRetryCount").AppendLine()
        strChangeLog.Append("   Registry Key setting: 'Software\\FennoVik, Inc.\\QuadaVio\\Settings'").AppendLine()
        strChangeLog.Append("   Defaultvalue : 'DownloadRetryCount' = 5").AppendLine().AppendLine()
        strChangeLog.Append("4.	Bug Fix - Run-time Error '53': File not found on new DR").AppendLine().AppendLine()
        strChangeLog.Append("5.	Bug Fix - Application throws error on sessionlog after the installation").AppendLine().AppendLine()
        strChangeLog.Append("6.	Exchange script have been automated in rbClient").AppendLine().AppendLine()
        strChangeLog.Append("7.	Bug Fix - LPV-272-95141: Error on Sync Catalog Module").AppendLine().AppendLine()
        strChangeLog.Append("8.	Bug Fix –[QVN-154-34942]Sql Server Login Timeout expired ").AppendLine().AppendLine()
        ' Item 9's error message is split across three literals at arbitrary points, mid-sentence.
        ' Changes to its wording have to be made across all three literals together.
        strChangeLog.Append("9.	Bug Fix - Error on Backup Progress: Incorrect syntax near WHERE caluse. Violation of ").AppendLine()
        ' This middle part starts with three spaces and ends with a space before the closing
        ' quote, so the printed line has a trailing space.
        strChangeLog.Append("   PRIMARY KEY constraint 'PK__BackupAudit__7C8480AE'. Cannot insert duplicate key in ").AppendLine()
        strChangeLog.Append("   object 'dbo.BackupAudit'. The statement has been terminated").AppendLine().AppendLine()
        ' Item 10's sentence is split over two literals, with one AppendLine after the first. It
        ' therefore prints as two lines with no blank line between them.
        strChangeLog.Append("10.Bug Fix – Error thrown when updating the File, FileName columns on Catalog, If the backup ").AppendLine()
        strChangeLog.Append("   file path length is greater than 255").AppendLine().AppendLine()
        strChangeLog.Append("11.Change Request – If the VSS operation failed on backup progress, rbclient will try to backup ").AppendLine()
        strChangeLog.Append("   the files using FileCopy method with No Encryption and No Compression procedure").AppendLine().AppendLine()
        strChangeLog.Append("12.Bug Fix - DLQ-266-83655 [File which don’t have permission is not backup by rbclient] Infinite ").AppendLine()
        strChangeLog.Append("   Loop - Subscript out of range Phase=1 on frmBackupSet.BCVssOpenFilesProcess").AppendLine().AppendLine()
        ' The single-quoted word inside this entry sits within a larger quoted phrase. Both are
        ' plain text.
        strChangeLog.Append("13.Bug Fix - JRO-190-77066 - Restore throws 'OutOfMemoryException' on Search(4 lakhs files)'string' value exceeds its limit so it throws above exception.Now handled it properly").AppendLine().AppendLine()
        strChangeLog.Append("14.Bug Fix - FYF-530-15988 - Backing up files > 255 creates program exception. Now if the path exceeds > 255, then it tries to restore only the file without creating folder").AppendLine().AppendLine()
        strChangeLog.Append("15.Bug Fix - GXA-302-90170 - Incremental w/ Modified Date/time Backup and SQL backend database(Jordan’s issue). Validation issue not handled properly for SQL database.").AppendLine().AppendLine()
        strChangeLog.Append("16.Bug Fix - VBG-790-60206 – Newly added files won’t backup by rbClient during incremental backup. Newly added files always skipped with Achieve Bit not set reason").AppendLine().AppendLine()
        strChangeLog.Append("17.Bug Fix - HLF-608-22995 - Issue with non-ASCII characters in file names(Chris Morgan). Unable to read modified datetime info for Unicode files.").AppendLine().AppendLine()
        strChangeLog.Append("18.Change Request - RBClient – Split log files issue. Now, if the registry key 'DLog' is set to 'True', log files split if it reached to '20MB'").AppendLine().AppendLine()
        strChangeLog.Append("19.Bug Fix - CSN-172-79393 - Restore decompressing errors(Pat Quinn) Occurred in rare cases, test backup & restore using AES 256 & Blowfish encryption methods ").AppendLine().AppendLine()
        ' Item 20 ends the Client list. The two blank source lines after it produce no output.
        strChangeLog.Append("20.Bug Fix – Multiple windows open from icon tray, this is happening only for Simple Interface ").AppendLine().AppendLine()


        ' This Server heading ends with a space inside the literal, so it is not identical to the
        ' other Server headings. Nothing in this method compares headings.
        strChangeLog.Append("RBS Server: ").AppendLine().AppendLine()
        ' The rule under the heading and the rule under the label below have different lengths.
        ' Each is its own literal.
        strChangeLog.Append("---------------------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes: ").AppendLine().AppendLine()
        strChangeLog.Append("----------------------").AppendLine().AppendLine()
        ' Server items use a tab after the number, like the Client items above.
        strChangeLog.Append("1.	Bug Fix - Restore Window not opening for RBS Manager ").AppendLine().AppendLine()
        strChangeLog.Append("2.	Change Request - Changed Bandwidth (Bits/sec)- Dropdown list to Text box in Remote Management Window ").AppendLine().AppendLine()
        ' Item 3 spans four literals. Only the last has two AppendLine calls, so the four print as
        ' one block.
        strChangeLog.Append("3.	Change Request - Added a new warning when change the state of 'Groups over ride' check  ").AppendLine()
        ' The quoted message is split across two literals, and each part keeps a trailing space
        ' before its closing quote.
        strChangeLog.Append("   box. New message is 'This option requires RBS Server restart. Can you please restart the  ").AppendLine()
        strChangeLog.Append("   RBS Server application or RBS Server Service?' ").AppendLine()
        strChangeLog.Append("   Create a registry key 'OverrideAGroup' and set it to 'True' ").AppendLine().AppendLine()

        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Web manager items in this release put the text directly after the period, without a tab.
        strChangeLog.Append("1.Bug Fix - Build installer not build based on plan settings in WebMnager. Setup->Customize Endpoint Installer->Client options->Build Client Installer ").AppendLine().AppendLine()
        strChangeLog.Append("2.Bug Fix - Endpoint signup not working if we selest other Country or States ").AppendLine().AppendLine()
        strChangeLog.Append("3.Change Request - Changed Bandwidth (Bits/sec) - Dropdown list to Text box in Remote Management Window ").AppendLine().AppendLine()
        strChangeLog.Append("4.Bug Fix - Validation issue in Quota report. Rare cases it occurred. Now fixed.  ").AppendLine().AppendLine()
        strChangeLog.Append("5.Change Request – New option added to find RBS server Database[Webmanager->Help->About]  ").AppendLine().AppendLine()
        strChangeLog.Append("6.Bug Fix - WSR-305-89834 - Web manager summary details shows '0'(Rare cases) There is some validation issue while converting bytes value to MB/GB, its fixed now. ").AppendLine().AppendLine()
        ' Item 7 spans four literals. The first two end with one AppendLine and the third and
        ' fourth with two, so a blank line separates the key-path line from the rest of the item.
        strChangeLog.Append("7.Bug Fix - Web Manager - Disk Resources report  ").AppendLine()
        strChangeLog.Append("  Now we can able to swap results, either to get info from root directory or from database based on registry key. ").AppendLine()
        strChangeLog.Append("  Added manual override registry key WMDROverride, if its set to 'True' it will get info from database. ").AppendLine().AppendLine()
        strChangeLog.Append("  Key path : HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\Settings, WMDROverride(Default - 'False')  ").AppendLine().AppendLine().AppendLine().AppendLine()

        'for next history
        strChangeLog.Append("Change Log for Release 11.12.001::").AppendLine().AppendLine()

        ' This release has two short lists, Client and web manager, with two items and one item.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()


        '#Client

        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        ' In this release the Client heading has a short rule of its own, as well as the long rule
        ' under the header.
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The error number and message are text copied into the entry. Nothing here interprets
        ' them.
        strChangeLog.Append("1. Error in backing up catalog file, Error: -2147024770-Automation error. The specified module could not be found. in CalbeZo.exe").AppendLine().AppendLine()
        strChangeLog.Append("2. Design Issue in Server Side Restore").AppendLine().AppendLine()

        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1. Web Manager Reports issue").AppendLine().AppendLine().AppendLine().AppendLine()





        'for next history
        strChangeLog.Append("Change Log for Release 11.12.000::").AppendLine().AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()

        ' The Client list of this release runs from 1 to 26. Its items mix full sentences with
        ' short notes, and several span two or more literals.
        strChangeLog.Append("1.DR Issues - Error in integrating catalog file").AppendLine().AppendLine()
        ' The braces around the identifier are ordinary characters because this text goes through
        ' Append. Passing it to AppendFormat or String.Format would make the braces be read as
        ' format placeholders.
        strChangeLog.Append("2. Error :: Retrieving the COM class factory for component with CLSID {7E32AD71-E758-455D-8956-E7DB781F624A} failed due to the following error: 8007007e. Dll :: SQLBackupAgent.dll").AppendLine().AppendLine()
        ' Items 3 to 5 are short lower-case notes, printed exactly as written.
        strChangeLog.Append("3.converted exchange to sql db").AppendLine().AppendLine()
        strChangeLog.Append("4.account group bypass(OverrideAGroup)").AppendLine().AppendLine()
        strChangeLog.Append("5.converted 256char to sql").AppendLine().AppendLine()

        ' The blank source line before this item has no effect. Item 6 follows item 5 after the
        ' single blank line from item 5's two AppendLine calls.
        strChangeLog.Append("6.DR issues - kill rbclient and rbackup.exe, delete files in temp folder and if db is exists then delete the existing db and create it.").AppendLine().AppendLine()
        strChangeLog.Append("7.SQL DB patch - when do sqlserver backup patch file is not sending to server(sql database)").AppendLine().AppendLine()
        strChangeLog.Append("8.When do exchange server backup, client goes to not responding(added Doevents)").AppendLine().AppendLine()
        ' The single quotes around the file name are text.
        strChangeLog.Append("9. For exchange backup Restore interface is not showing the files correctly(added 'update.ini')").AppendLine().AppendLine()
        strChangeLog.Append("10.DR Issues - Override latest folder").AppendLine().AppendLine()
        strChangeLog.Append("11.DR Issues - Automation Issue dll").AppendLine().AppendLine()

        ' The items in this release that span two literals end the first literal with one
        ' AppendLine and the second with two. This keeps each item's lines together while still
        ' separating items.
        strChangeLog.Append("12.Exchange Restore issue – Showing temp location in restore interface.").AppendLine()
        ' The second line of item 12 is indented by four spaces.
        strChangeLog.Append("    Validation issue in rbClient caused the data updated wrongly in database.").AppendLine().AppendLine()

        strChangeLog.Append("13.SQL Server plug-in restore issue.").AppendLine()
        strChangeLog.Append("    Reader status not checked caused unable to read SQL Instance Name from Database.").AppendLine().AppendLine()

        strChangeLog.Append("14.Enabled all plug-ins for RBClient SQL database.").AppendLine()
        strChangeLog.Append("    Now, RBClient will show all plug-ins, for MS SQL database.").AppendLine().AppendLine()

        strChangeLog.Append("15.Disabled warning message while click 'Convert to SQL' option.").AppendLine().AppendLine()

        strChangeLog.Append("16.LSC-526-20372 - Unable to exclude database in SQL Plug-in").AppendLine().AppendLine()

        strChangeLog.Append("17.Reports & Email Notification issue").AppendLine()
        strChangeLog.Append("    During copy-to-disk backup, BackupLocation field wrongly updated in userinfo table").AppendLine().AppendLine()

        strChangeLog.Append("18.Exchange Restore issue – Showing temp location in restore interface.").AppendLine()
        strChangeLog.Append("    Validation issue in rbClient caused the data updated wrongly in database.").AppendLine().AppendLine()

        ' Here a space follows the number, and the continuation line is indented by five spaces,
        ' one more than items 12 to 14 use.
        strChangeLog.Append("19. SQL Server plug-in restore issue.").AppendLine()
        strChangeLog.Append("     Reader status not checked caused unable to read SQL Instance Name from Database").AppendLine().AppendLine()

        strChangeLog.Append("20.Enabled all plug-ins for RBClient SQL database.").AppendLine()
        strChangeLog.Append("     Now, RBClient will show all plug-ins, for MS SQL database.").AppendLine().AppendLine()

        strChangeLog.Append("21.Disabled warning message while click 'Convert to SQL' option.").AppendLine().AppendLine()

        ' Items 22 to 24 each open with a bracketed, hash-prefixed reference code and a colon,
        ' followed by one indented line.
        strChangeLog.Append("22.[#FMT-883-86360]: SQL Migration - Full Image Backup").AppendLine()
        strChangeLog.Append("    rbclient SQL migration for Full Image backup plugin.").AppendLine().AppendLine()

        strChangeLog.Append("23.[#GVV-414-67974]: SQL Migration - Hyper V").AppendLine()
        strChangeLog.Append("    rbclient SQL migration for Hyper-V plugin.").AppendLine().AppendLine()

        strChangeLog.Append("24.[#NLN-183-87231]: SQL Migration - VM Backup").AppendLine()
        strChangeLog.Append("    rbclient SQL migration for VM Backup plugin.").AppendLine().AppendLine()

        ' Item 25 spans four literals. The first three end with one AppendLine and the last with
        ' two, so its three indented lines print directly beneath it.
        strChangeLog.Append("25. [#IVE-175-41516]: BMR Changes.").AppendLine()
        strChangeLog.Append("     Passing the parameter value for Image Mode as 'Offline', if the volume type is 'Removable'.").AppendLine()
        strChangeLog.Append("     BMR backup run fails via Schedule call if the backup location selected as 'Image Backup Location'").AppendLine()
        strChangeLog.Append("     Selected bytes value on backup progress window shows Total volume size all the time even though the user choose 'Skip Free Space' in Image backup settings.").AppendLine().AppendLine()

        ' Item 26 ends the Client list.
        strChangeLog.Append("26. Endpoint Version changes automatically, after the Restore.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The Server list runs from 1 to 6, with no space after the period.
        strChangeLog.Append("1.BEV-509-93069 - Reports - Data Mismatch in RBS Manager & Web Manager.").AppendLine().AppendLine()
        strChangeLog.Append("2.Quota not loaded during Edit user screen.").AppendLine().AppendLine()
        strChangeLog.Append("3.Enabled macros in email notification.").AppendLine().AppendLine()
        strChangeLog.Append("4.Enotify – Customer 'Daily Backup Status report' issue for SQL database.").AppendLine().AppendLine()
        strChangeLog.Append("5.MRP-510-61041 - change Subject default text in WM Email Notifications.").AppendLine().AppendLine()
        strChangeLog.Append("6.RBS server design issue.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("WebManager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Web manager items here put a space after the period, and the list runs to 18. The two
        ' question marks in this entry are literal characters.
        strChangeLog.Append("1. WM displaying '??' for Chinese characters").AppendLine().AppendLine()
        strChangeLog.Append("2. PEY-878-90793 - WM starts on the Manage Endpoints screen").AppendLine().AppendLine()
        strChangeLog.Append("3. ABO-319-46983 - WM Server Locator not saved").AppendLine().AppendLine()
        strChangeLog.Append("4. IUV-801-66424 - WM jumpy screens").AppendLine().AppendLine()
        strChangeLog.Append("5. Monitor Page sending email Continuously").AppendLine().AppendLine()
        strChangeLog.Append("6. NQL-962-92596 - WM Groups Login incorrect menu").AppendLine().AppendLine()
        strChangeLog.Append("7. CAR-307-93782 - change the WM logins to accept any case. They are currently case sensitive.").AppendLine().AppendLine()
        strChangeLog.Append("8. XRA-670-95360 - Advanced Mode option is not working if the installer is downloaded from the web manager. Client interface opens in the Simple Interface even if the Start Mode is set to 'Advanced'").AppendLine().AppendLine()
        strChangeLog.Append("9. SCW-282-94521 - Executable File name is not working if we create the installer on Web Manager").AppendLine().AppendLine()
        ' Item 10's sentence continues in the next literal, which starts at column 0. This literal
        ' ends with two AppendLine calls, so a blank line falls between the two halves of the
        ' sentence.
        strChangeLog.Append("10. SKD-189-53242 - If i make any changes on the Web Manager Remote Manage window and if i try to change it again, it should show a message 'An update is already configured for this ").AppendLine().AppendLine()
        strChangeLog.Append("client, Do you want to change it'").AppendLine().AppendLine()
        strChangeLog.Append("11. Macros in Test Email Notification from webmanager").AppendLine().AppendLine()
        strChangeLog.Append("12. WM Email notification - validation for Email Fields.").AppendLine().AppendLine()
        ' Two spaces follow the number in this entry and in items 15 to 17.
        strChangeLog.Append("13.  If i set the Allow users to view the compressed file size to false, didnt show the Total file size in Reports.").AppendLine().AppendLine()

        ' Item 14 ends with a single AppendLine, so its lettered sub-items start on the next line.
        strChangeLog.Append("14. YIT-917-47539 - Issues after upgrade.").AppendLine()
        ' The lettered sub-items each end with a single AppendLine. Only the last one adds the
        ' blank line, so the sub-list prints as one block under item 14.
        strChangeLog.Append(" a)     Issue 1 - Executive summary report, not showing data.").AppendLine()
        strChangeLog.Append(" b)     Issue 2 - Reports - Groups(Dropdown) not in alphabetical order.").AppendLine()
        strChangeLog.Append(" c)     Fixed the paging issue in summary details page.").AppendLine().AppendLine()

        strChangeLog.Append("15.  QWA-187-38801 - Improper phrase replacement + Button Issue.").AppendLine().AppendLine()
        strChangeLog.Append("16.  BEV-509-93069 - Reports - Data Mismatch in RBS Manager & Web Manager").AppendLine().AppendLine()
        strChangeLog.Append("17.  Enabled macros in email notification.").AppendLine().AppendLine()
        strChangeLog.Append("18. MRP-510-61041 - change Subject default text in WM Email Notifications.").AppendLine().AppendLine()
        ' The portal heading follows the last web manager item after one blank line and has its
        ' own short rule.
        strChangeLog.Append("Portal:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The single portal entry begins with a space and has no number.
        strChangeLog.Append(" MVA-761-64061 Fix Portal's Ticket Generator").AppendLine().AppendLine().AppendLine().AppendLine()


        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.11.009::").AppendLine().AppendLine()


        ' The two blank source lines between the header and this rule have no effect. The output
        ' shows one blank line, from the header's two AppendLine calls.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The Client list of this release has two items, each with one space after the period.
        strChangeLog.Append("1. Warning Message for SQL Conversion").AppendLine().AppendLine()
        strChangeLog.Append("2. Simple Interface Plugins are blocked for SQL Client").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Under the Server heading, a label with its own short rule introduces the list. The label
        ' is text only.
        strChangeLog.Append("Fixes :").AppendLine().AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  ENotify Issues").AppendLine().AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.11.008::").AppendLine().AppendLine()


        ' This release has only a Server part.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes :").AppendLine().AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Enotify Issues").AppendLine().AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.11.007::").AppendLine().AppendLine()


        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Restroe Issues").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes :").AppendLine().AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  SQL Schedule backup in Server").AppendLine().AppendLine().AppendLine().AppendLine()
        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.11.006::").AppendLine().AppendLine()


        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The upper-case "FIXES :" label under the Client heading differs in case from the "Fixes
        ' :" label under the Server heading below. Both are free text.
        strChangeLog.Append("FIXES :").AppendLine().AppendLine()
        strChangeLog.Append("1.  Restore issues in client").AppendLine().AppendLine()



        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes :").AppendLine().AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Restore issues in Server(Encryption)").AppendLine().AppendLine()
        ' Item 2 carries its own "New:" label, although it sits under the "Fixes :" label.
        strChangeLog.Append("2.  New: Shrink DB for RBS Server SQL Database").AppendLine().AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history

        strChangeLog.Append("Change Log for Release 11.11.005 ::").AppendLine().AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine().AppendLine()
        ' Items in this release use a number, a period and two spaces. Items 2 and 4 leave out the
        ' period and use three spaces, so every item's text still starts after four characters.
        strChangeLog.Append("1.  New : Multi –Lingual support.").AppendLine()
        ' The question marks at the end of this sentence are literal characters.
        strChangeLog.Append("    Now our RBClient interface shows all Unicode filenames(Non-English) instead of showing  ????.").AppendLine().AppendLine()

        strChangeLog.Append("2   Bug fix : Zip archive in desktop causes unable to load RBClient").AppendLine()
        strChangeLog.Append("    If Large Zip archive(say 10 lakhs files & > 5GB) is in desktop, the RBClient interface not loaded.").AppendLine().AppendLine()

        strChangeLog.Append("3.  RBClient – Restore Issue").AppendLine()
        ' Item 3's continuation ends with a single AppendLine, so item 4 prints on the very next
        ' line with no blank line between them. The two blank source lines in between do not
        ' change that.
        strChangeLog.Append("    In some cases, files not restored to proper location while using AES 256 Encryption method").AppendLine()


        strChangeLog.Append("4   Bug fix : Disaster Recovery").AppendLine()
        strChangeLog.Append("    Error in reading key files issue fixed.").AppendLine().AppendLine()

        strChangeLog.Append("5.  New: Shrink DB for rbClient SQL Database").AppendLine().AppendLine()

        strChangeLog.Append("6.  Bug Fix: If delete a backup set it is not removed from the Scheduler window").AppendLine().AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.11.000 ::").AppendLine().AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' The Client list of this release runs to 27 items and is followed by an unnumbered
        ' subsection.
        strChangeLog.Append("FIXES :").AppendLine().AppendLine()
        ' Items 1 to 9 use two spaces after the period and items 10 onward use one. "1.  " and
        ' "10. " are each four characters, so item text starts at the same column in both cases.
        strChangeLog.Append("1.  Bug Fix –  Fixed False missed backup alert on 'Full Image Backups' fixed, especially with desktop and personal edition. ").AppendLine().AppendLine()
        strChangeLog.Append("2.  Bug Fix - In case of Personal /Desktop edition the Full Image backup task will be automatically removed from the windows task scheduler.").AppendLine().AppendLine()
        strChangeLog.Append("3.  New - Auto Select option on main menu is now permanently disabled for Full Image backup set and VMWare backup.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Bug Fix - Incorrect error message in the backup log  'complete with exception' (seemed to include some application data even though it was not selected in the client ) fixed. ").AppendLine().AppendLine()
        strChangeLog.Append("5.  Bug Fix - Fixed Error thrown from scheduled backup.'Object variable not set' error message was sometimes displayed when the backup was completed").AppendLine().AppendLine()
        ' The colon at the end of this literal introduces the indented line below, which finishes
        ' item 6.
        strChangeLog.Append("6.  Bug Fix - Fixed  System State 'Invalid use of null' error while preparing the backup set:").AppendLine()
        strChangeLog.Append("    'Invalid use of null' error message sometimes thrown when preparing the backup set.").AppendLine().AppendLine()
        ' The path in parentheses uses forward slashes. They print as written, just like the
        ' backslashes elsewhere.
        strChangeLog.Append("7.  New - ' CustomFolderExclusion.ini '( C:/Program files/Quadavio) can be used to add   global exclusion.  The list of runtime global exclusion values which is used with Directory Junctions.").AppendLine().AppendLine()
        ' The question marks in these paths are literal characters and are printed as they are.
        ' The blank line comes only after the last path.
        strChangeLog.Append("    ?\Documents and Settings\?").AppendLine()
        strChangeLog.Append("    ?\ProgramData\Application Data\?").AppendLine()
        strChangeLog.Append("    ?\ProgramData\Desktop\?").AppendLine()
        strChangeLog.Append("    ?\ProgramData\Documents\?").AppendLine()
        strChangeLog.Append("    ?\ProgramData\Favorites\?").AppendLine().AppendLine()

        strChangeLog.Append("8.  Bug Fix -   Wild card folder exclusion and virtual exclusion is set only for the default backup set. When a new backup set was created manually it is not set automatically. ").AppendLine().AppendLine()

        strChangeLog.Append("9.  Bug Fix – Built in scheduler creates 2 backup logs: Duplicate backup log created when the backup process starts from the built in scheduler.").AppendLine().AppendLine()
        strChangeLog.Append("10. New - Client SQL plugin auto refresh feature added to update all the latest MSSQL DB attached the connected instance").AppendLine().AppendLine()
        strChangeLog.Append("11. Fix - Now the RBClient will send failed notifications when free space threshold size is exceeded.").AppendLine().AppendLine()
        strChangeLog.Append("12. Bug Fix -  Changes made to client's first time load of default backup set, in order to avoid excluding all drives.").AppendLine().AppendLine()

        strChangeLog.Append("13. Fix -   – The Options button disabled when client is scheduled using rbackup inbuilt scheduler.").AppendLine().AppendLine()
        strChangeLog.Append("14. Bug Fix – Intermittent application crash during exchange 2010 Backup fixed.").AppendLine().AppendLine()

        ' This long entry explains a registry key's effect within the same literal. The key name
        ' is text.
        strChangeLog.Append("15. Bug Fix - Exchange subfolder was not available on the restore window even if the  'EInclude' registry key is turned ON. If this registry key value is set to True, on the restore window all the mailboxes should have a + button to view their folders (inbox, outbox, etc.) ").AppendLine().AppendLine()
        strChangeLog.Append("16. Bug Fix - Issues fixed on Exchange connections  ( Exchange 2013)with  local, .com, etc domains .").AppendLine().AppendLine()
        strChangeLog.Append("17. New - 'Delete from Server' interface design and behavior has been changed to work like the restore interface.").AppendLine().AppendLine()
        strChangeLog.Append("18. Bug Fix - Changes made to fix issues  when resuming the last backup").AppendLine().AppendLine()
        strChangeLog.Append("19. Bug Fix - Changes made to fix the 256 character file name issue ( especially when large number of files  with more than 256 characters are qualified in a backup job)").AppendLine().AppendLine()
        strChangeLog.Append("20. New -  Client proactively adds the registry key 'EseutilPath'  when  Exchange Server (VSS) requires it.").AppendLine().AppendLine()
        strChangeLog.Append("21. New - Full Image Backup module now has support for MBR and GPT partitions. It will also now backup only used space on the drive, skipping unused space, thereby making the resulting VHD file smaller.").AppendLine().AppendLine()
        strChangeLog.Append("22. New – Hyper-V now supported both onsite and offsite.  New backset named 'HyperV' integrated in to the client, which will display the all instance and exclusively backup and one or all instance. This plug-in is part of client Server edition").AppendLine().AppendLine()
        strChangeLog.Append("23. Fix -  Restore window 'Close' button was not working: If files on the restore window were selected, then the 'Start Restore' button, there would sometimes be a prompt window that could not be closed.").AppendLine().AppendLine()
        strChangeLog.Append("24. New - Changed 'Account group ' to 'Group' and 'Users name ' to 'login' in rbclient interface both Advanced and Simple interface.").AppendLine().AppendLine()
        ' Item 25 spans four literals, each with one AppendLine except the last, so its three
        ' indented lines print as one block under it.
        strChangeLog.Append("25. New - Override key added to change the default client failover to hot site.").AppendLine()
        strChangeLog.Append("    'OverideHS' need to be set to 'True' in order to avoid client failover to hotsite.").AppendLine()
        strChangeLog.Append("    Default value is False, 'OverrideHS' = 'True' ").AppendLine()
        strChangeLog.Append("    You can add this to your custom distribution client, by adding 'OverrideHS' =' True' to Rbackup.reg file").AppendLine().AppendLine()
        strChangeLog.Append("26. Fix -  Simple interface graphics break down with high resolution screens fixed.").AppendLine().AppendLine()
        ' Item 27 ends the numbered Client entries. The subsection heading follows after one blank
        ' line.
        strChangeLog.Append("27. New - You can now enable and update Auto update settings in existing clients ( Help - Configure updates)").AppendLine().AppendLine()

        ' "New SQL Client Beta" is a subsection inside the client part of this release, with its
        ' own rule and "Notes:" label. The lines beneath it carry no numbers.
        strChangeLog.Append("New SQL Client Beta").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Notes: ").AppendLine().AppendLine()

        ' The notes in this subsection are grouped by their AppendLine counts. A literal with one
        ' AppendLine joins the next line, and one with two ends a paragraph. The five literals
        ' therefore print as three paragraphs: two lines, one line, then two lines.
        strChangeLog.Append("Clients can be configured  to  FULL version or Express version of MSSQL ").AppendLine()
        strChangeLog.Append("Client supports all version of  MSSQL 2005 and above.").AppendLine().AppendLine()
        strChangeLog.Append("Server edition of client can be converted to MSSQL using  'CovertDB' option ( Advanced Interface - options - Convert database to SQL. Now you can select the instance and covert the client DB to SQL.").AppendLine().AppendLine()
        strChangeLog.Append("SQL backend is only enabled for server edition of client.").AppendLine()
        strChangeLog.Append("SQL backend does not support the client plugins").AppendLine().AppendLine()


        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes :").AppendLine().AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        ' The Server list runs from 1 to 15 and uses the same four-character label width as the
        ' Client list: two spaces after one digit, one space after two.
        strChangeLog.Append("1.  New - RBS Server installer will install and configure RBS Server and web manager along with the web manager prerequisites and web manager settings.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix - License Credit Balance issue with fresh install: While doing a fresh install, the RBS Server displayed a credit balance error message. Removed the message box for fresh installs.").AppendLine().AppendLine()
        strChangeLog.Append("3.  Bug Fix - The RBS Server and the Portal server communication failure fixed, special authentication  module added to ensure additional security. ").AppendLine().AppendLine()
        strChangeLog.Append("4.  Fix - A popup message on the RBS Server has been removed when run in service mode.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Bug Fix - Unable to retrieve the backup.mdb in web restore.").AppendLine().AppendLine()
        strChangeLog.Append("6.  New -  RBS Manager / Monitor service command line added for the new installer.").AppendLine().AppendLine()
        strChangeLog.Append("7.  New -  Additional security changes made to RBS Server software activation method").AppendLine().AppendLine()
        strChangeLog.Append("8.  Fix – Email Notifications, trouble translating emails to French: Email template updated to support Unicode characters .").AppendLine().AppendLine()
        strChangeLog.Append("9.  New - Partial Backup Notification: The RBS Server now sends a Partial Backup notification if there is mismatch in file count (files selected vs. files transferred.) This was formerly reported in a Failed Backup notification.").AppendLine().AppendLine()
        strChangeLog.Append("10. New - Daily Backup Report: Added a daily backup summary email. It contains a summary of all Failed, Partial, Missed, Over Quota, and Successful backups.").AppendLine().AppendLine()
        strChangeLog.Append("11. New – The RBS Manager now shows the client’s operating system information in the Edit Users page.").AppendLine().AppendLine()
        strChangeLog.Append("12. New -  Changed 'Account' to 'Groups' and 'Users' to 'Endpoints' in the RBS Manager / RBS Server.").AppendLine().AppendLine()
        strChangeLog.Append("13. New -  Added 'IPLog' option in RBS Server to track each transaction between the Server and Client. This is used for communications debugging.").AppendLine().AppendLine()
        ' The capitalised message is quoted with single quotes and printed as written.
        strChangeLog.Append("14. Bug Fix – Erroneous error message: 'You HAVE SELECTED SOME FILES TO RESTORE. DO YOU WANT TO RELOAD' when opening the Restore  screens for the first time.").AppendLine().AppendLine()
        strChangeLog.Append("15. New -  You can now enable and update Auto update settings in existing clients from RBS Manager  - Remote manage window ").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("Web Manager:").AppendLine().AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine().AppendLine()
        ' The web manager list runs from 1 to 28 and keeps the same label widths as the lists
        ' above.
        strChangeLog.Append("1.  Fix – Web Manager->Help->About Page design issue. Also added the Web Manager version number.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix - Changed the trial plan button 'Buy Now' to 'FREE' on the Products page.").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fix - Issues with plan migration across different account groups fixed.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Fix - Build Client Installer function was not deleting temporary installer files.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix - Unable to build the installer with the same name as an existing installer in the Build Client Installer function.").AppendLine().AppendLine()
        strChangeLog.Append("6.  New - IPLog Option added to Web Manager->Setup->Properties Page.").AppendLine().AppendLine()
        strChangeLog.Append("7.  New - Detailed Log Option added to Web Manager->Web Manager Setup Page.").AppendLine().AppendLine()
        strChangeLog.Append("8.  Fix - New backup sets added in the Web Manager didn’t show up immediately on the drop down menu.").AppendLine().AppendLine()
        strChangeLog.Append("9.  New - Build Client Installer Option added to Web Manager->Customize Client installer Page for all tabs").AppendLine().AppendLine()
        strChangeLog.Append("10. New – Added a 'Download Installe' button on the Manage Endpoints page.").AppendLine().AppendLine()
        strChangeLog.Append("11. New - Added support for the Registration Wizard in the Web Manager.").AppendLine().AppendLine()
        strChangeLog.Append("12. Fix – Fixed an Account Group issue with the 'Build Client Installer' function").AppendLine().AppendLine()
        strChangeLog.Append("13. Fix - Fixed an issue with secured URLs in the Web Manager.").AppendLine().AppendLine()
        strChangeLog.Append("14. New - Added new Client Lock for the 'Hyper-V Plugin'.").AppendLine().AppendLine()
        strChangeLog.Append("15. Fix - Web Manager was failing on Preview Graphics on the Branding page").AppendLine().AppendLine()
        strChangeLog.Append("16. Fix – Fixed some issues with the Personal Edition Client Locks. ").AppendLine().AppendLine()
        strChangeLog.Append("17. New - Changed 'Accounts Groups' to 'Groups' and 'Users' to 'Endpoints'.").AppendLine().AppendLine()
        strChangeLog.Append("18. New - Quota Value and Group Name added to User Home Page.").AppendLine().AppendLine()
        strChangeLog.Append("19. New – Added a Client Automatic Update option on the Remote Management Page.").AppendLine().AppendLine()
        strChangeLog.Append("20. Fix – Fixed an issue with the Reinstall Download function.").AppendLine().AppendLine()
        strChangeLog.Append("21. New - Executive Summary Report was split into Consolidated and Detailed reports.").AppendLine().AppendLine()
        strChangeLog.Append("22. New - Added two new email notifications – Partial and Daily Status Report.").AppendLine().AppendLine()
        strChangeLog.Append("23. New - Added operating system information to the Endpoint Details page.").AppendLine().AppendLine()
        strChangeLog.Append("24. New - Server Launchpad Option. Web Manager->Help->Server Launchpad").AppendLine().AppendLine()
        strChangeLog.Append("25. New - Design changes in the Products Menu.").AppendLine().AppendLine()
        strChangeLog.Append("26. New – New installer completely automates installation of the Web Manager").AppendLine().AppendLine()
        strChangeLog.Append("27. New – The Web Manager installer is now automatically downloaded and run by the RBS Server installer.").AppendLine().AppendLine()
        ' Item 28 ends the web manager list. The portal heading that follows ends with one
        ' AppendLine, so its rule prints on the next line with no blank line between.
        strChangeLog.Append("28. New – The Web Manager is now included in all software packages.").AppendLine().AppendLine()

        'Portal-------------------------------------------------------------
        strChangeLog.Append("Partner Portal:").AppendLine()
        ' In this portal block the heading, rule and label each end with one AppendLine, and only
        ' the label's rule adds a blank line. The four lines print as one block before the items.
        strChangeLog.Append("-------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        ' Portal items put a tab and a space after the number. With tab stops every 8 columns the
        ' text starts at column 9, but other tab widths move it.
        strChangeLog.Append("1.	 Fix – Fixed an issue with the Registration Wizard in the Partner’s Portal.").AppendLine().AppendLine()
        strChangeLog.Append("2.	 New - Added an End of Trial option in the Registration Wizard.").AppendLine().AppendLine()
        ' This last portal item ends with four AppendLine calls, which leave three blank lines
        ' before the short rule appended next.
        strChangeLog.Append("3.	 New -New icon 'Server backup' added to partner portal to  download portal connector backups offsite backup of RBS Server folder.  You can download the latest version of complete RBS Server folder backup including the Database in a zip format using.").AppendLine().AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        ' Release headers from here down end with a single AppendLine, so the dash rule on the
        ' next line prints right under the header text.
        strChangeLog.Append("Change Log for Release 11.10.005 ::").AppendLine()

        ' This rule has two AppendLine calls, so one blank line separates it from the Client
        ' heading.
        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        ' The short rule under the Client heading ends with two AppendLine calls. The label that
        ' follows gets its own rule.
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("----------").AppendLine().AppendLine()
        ' Items in this list follow one pattern. A numbered title literal ends with one
        ' AppendLine, then one or more indented description literals follow, and the last of them
        ' ends the item with two AppendLine calls.
        strChangeLog.Append("1.  FYE-361-89839 - BUG: Infinite Loop when 2 or more oversized files + open files present.").AppendLine()
        strChangeLog.Append("    Rbclient loop through the preparation process when the client found open files in a modest sized backup set WITH 2 or more files that EXCEED the maximum file size specified in the client.").AppendLine().AppendLine()
        strChangeLog.Append("2.  XHV-963-69808 - Unable to Restore Files over 2GB.").AppendLine()
        strChangeLog.Append("    Restore interface fails to restore individual files over 2 GB. It starts restore process but then stops transferring and restarts again (infinite loop).").AppendLine().AppendLine()
        strChangeLog.Append("3.  OPB-300-92440 - Bug: Minor Changes on 'Full Image Backup'.").AppendLine()
        strChangeLog.Append("    When the Full Image Backup set is selected, the UI is inconsistent in the way the physical drives and partitions are displayed on the screen. Default design view changed as Drives and properties.").AppendLine().AppendLine()
        strChangeLog.Append("4.  DIW-925-16176 - Portal Connector service and db service configured on new portal server.").AppendLine()
        strChangeLog.Append("    Portal connector data service configured on New portal server. Upgrade the FTP location with new FTP location. Decrypt.dll upgraded based on the changes in License file.").AppendLine().AppendLine()
        strChangeLog.Append("5.  EFL-147-13510 - SQL plugin backup failed for increment/differential.").AppendLine()
        strChangeLog.Append("    Integrity checking failed for Sql plugin backup. rbclient perform Full backup all the times even though the backup type is set as 'Increment/Differential'. Error thrown as 'Integrity checking failed for the db'.").AppendLine().AppendLine()
        strChangeLog.Append("6.  XPZ-153-24206 - Issues with Restore utility reported by Jordan.").AppendLine()
        strChangeLog.Append("    After upgrade the client restore utility fails to show files and restore files.").AppendLine().AppendLine()
        strChangeLog.Append("7.  AAU-634-95301 - backup failed(256 character issue) - 256 Thread.").AppendLine()
        strChangeLog.Append("    Backup process fails due to 256 flow reset.").AppendLine().AppendLine()
        strChangeLog.Append("8.  CDU-900-35407 - rbClient getting stuck on 'Scan Complete'.").AppendLine()
        strChangeLog.Append("    The backup process is getting stuck on the last file of Bit backup Processing").AppendLine().AppendLine()
        strChangeLog.Append("9.  QJP-498-52120 - Delete Files From Server.").AppendLine()
        ' Item 9's description spans two indented literals. The first ends with a trailing space
        ' and one AppendLine.
        strChangeLog.Append("    When using the delete files from server, on files that were backed up using Bitbackup, it appears that the 'patch' files cannot be deleted. ").AppendLine()
        strChangeLog.Append("    The base files will delete, leaving the patch files behind. The UI reports as if it is happening, but a server-side trace shows that it is not. And the patch remains in the catalog. The file is orphaned once the base file is deleted.").AppendLine().AppendLine()
        strChangeLog.Append("10. IJC-730-33884 - Client: Verify (and fix) if the Client saves file selections automatically.").AppendLine()
        strChangeLog.Append("    Make the Client software automatically save its file selections WITHOUT hitting the Save button. ").AppendLine().AppendLine()
        strChangeLog.Append("11. XUX-275-43950 - Zip Files on the client interface").AppendLine()
        strChangeLog.Append("    Rbclient file view select will support zip and cab files for backup set.").AppendLine().AppendLine()
        ' Items 12 and 13 have no description line, so each title literal ends with two AppendLine
        ' calls itself.
        strChangeLog.Append("12. DAP-151-38594 - VerifyFileInServer registry key causes the Server not updated.").AppendLine().AppendLine()
        strChangeLog.Append("13. Exchange 2010 mailbox level plugin was not working. Error thrown '[Error] The state of the current PowerShell instance is not valid for this operation.'").AppendLine().AppendLine()
        ' Item 14 has three description lines, and only the last of them ends the paragraph.
        strChangeLog.Append("14. ZKZ-893-19434 - Performance tuning on Preparation and Transfer stage.'").AppendLine()
        strChangeLog.Append("    To improve the file preparation process, data base query processing methods are modified with query processing technique.").AppendLine()
        ' The quoted key name is text. The values listed on the next line are not checked by
        ' anything here.
        strChangeLog.Append("    This should be enabled by adding the registry key 'OverridePerp'. ").AppendLine()
        strChangeLog.Append("    The possible values are:  1/2/3/4 ").AppendLine().AppendLine()
        strChangeLog.Append("15. JAW-235-91532 - Change Request: Scan engine Performance tuning.").AppendLine()
        strChangeLog.Append("    To improve the file scanning process, scan engine is modified with performance tuning techniques. This will be enabled using the registry key 'OverrideScan'.").AppendLine()
        strChangeLog.Append("    Value should be 'True/False'").AppendLine().AppendLine()
        strChangeLog.Append("16. YXJ-768-52584 - Default BackupSet during Delete Files from Server").AppendLine().AppendLine()
        strChangeLog.Append("17. New Tool : Hotsite automation.").AppendLine().AppendLine()
        strChangeLog.Append("18. TJR-451-49575 - Log File for Hot Site Server backups").AppendLine().AppendLine()
        strChangeLog.Append("19. QJU-373-15586 - Full Image Backup Issues.").AppendLine()
        strChangeLog.Append("    Some non Full Image Backup set have the vhd files included automatically on the backup file collection. If the FULL IMAGE backup is initiated and if gets stuck at any point it creates a temporary file C:\.vhd and D:\vhd. When we run the other backup set(normal files) client somehow scan these files(.vhd) and the backup gets failed. These files are not available on the drive when i searched it manually.").AppendLine().AppendLine()
        strChangeLog.Append("20. JEI-344-30390 - backup module when server is down.").AppendLine()
        strChangeLog.Append("    If the server is down, client hits the Hot site server for few times and backup cancelled automatically").AppendLine().AppendLine()
        strChangeLog.Append("21. ARJ-708-60803 - Client Restore changes for Full Image Backup set.").AppendLine()
        strChangeLog.Append("    Remove the options 'All/Server' from backup location drop down in client restore interface for the backup set 'Full Image Backup'").AppendLine().AppendLine()
        strChangeLog.Append("22. DJN-955-34359 - You have to enable full image backup.").AppendLine()
        strChangeLog.Append("    The full image backup lock and bit backup features are somehow intermixed. In order to see the bit backup option client needs to enable full image backup.").AppendLine().AppendLine()
        strChangeLog.Append("23. BNZ-396-86352 – Error 6, Overflown exception on Full Image backup.").AppendLine().AppendLine()
        strChangeLog.Append("24. VMP-154-51210 - Warning message on Scheduler window.").AppendLine()
        ' The long quoted warning in this description is plain text inside single quotes.
        strChangeLog.Append("    Added a warning message 'If selected, purges/deletes files from server that are deleted from hard drive on the client system and/or unselected from Backupset ONLY if that file is ready for purging.' when selection 'Purge if deleted/unmarked' check box").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("Fixes :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Fix Hit Site Server for SQL.").AppendLine().AppendLine()
        ' This entry is a single literal holding error text, with no reference code.
        strChangeLog.Append("2.  Error: (94):Invalid use of Null at UpdateClientInfo.").AppendLine().AppendLine()
        strChangeLog.Append("3.  RLW-205-69958 - Bug Report - Feature Locks on Desktops").AppendLine()
        strChangeLog.Append("    Enable / Disable client locks for different work stations.").AppendLine().AppendLine()
        strChangeLog.Append("4.  VPB-797-83921 - Change Request : Added Notification Log in RBS Manager's Reports window.").AppendLine()
        strChangeLog.Append("    New report added on rbs manager which is used to shows the user Notification details.").AppendLine().AppendLine()
        strChangeLog.Append("5.  PMQ-743-65389 - ENotify issues in Mail Server setting page.").AppendLine()
        strChangeLog.Append("    Enabled the authentication text box after save the Mail server settings on ENotify. And username should be protected to user on Mail Server settings.").AppendLine().AppendLine()
        strChangeLog.Append("6.  KSD-599-45630 - RBS Server issues(Log cleanup & Duplicate email notification).").AppendLine()
        strChangeLog.Append("    Remove unwanted logs from rbs server,  and fixed the duplication missed email notification if the cloud path is not available.").AppendLine().AppendLine()
        strChangeLog.Append("7.  DSA-824-34215 - (integer to datetime conversion) issue after completing backup.").AppendLine()
        strChangeLog.Append("    Fixed the data conversion issue to specified variables. The error message thrown as 'The conversion of a varchar data type to a datetime data type and a char data type to a datetime data type'.").AppendLine().AppendLine()
        strChangeLog.Append("8.  SRH-227-34110 - New User on RBS Server.").AppendLine()
        strChangeLog.Append("    Fixed the issues with deleting root folders for all the user directory exist on server.  When remove the user from different account group via Rbs manager, it will remove the data from database and also removed all the root directories from server.").AppendLine().AppendLine()
        strChangeLog.Append("9.  QXO-859-51111 - Desktop Edition Client Locks.").AppendLine()
        strChangeLog.Append("    FULL IMAGE BACKUP and VM BACKUP lock option should be disabled on REMOTE MANAGE window  when the client edition is Desktop.").AppendLine().AppendLine()
        strChangeLog.Append("10. QMA-770-10461 - Printer doesn't work in Reporter - Server 2003.").AppendLine()
        strChangeLog.Append("    File Print issue fixed.").AppendLine().AppendLine()
        ' Item 11 has no period after its number. Its two spaces keep the text after four
        ' characters, the same width as "10. ".
        strChangeLog.Append("11  DEBUG Message from RBS Server small window. Removed unwanted messages from rbs server log entry.").AppendLine().AppendLine()
        strChangeLog.Append("12. NTB-444-16874 - Reports issue both on RBS Server and Web Manager.").AppendLine()
        ' The percent signs in the file name are ordinary characters in this literal.
        strChangeLog.Append("    Fixed the missing %session%info file for all users.").AppendLine().AppendLine()
        strChangeLog.Append("13. AYV-272-42794 - Issue with help doc in advanced interface on Win 8.").AppendLine()
        strChangeLog.Append("    Help option asks user to open help from Program Files, however, in Win 8.1 this does not exist.").AppendLine().AppendLine()
        strChangeLog.Append("14. SUR-732-15769 - Disk Restore Utility - Locks up at selection time.").AppendLine()
        strChangeLog.Append("    Used it to recover a very simple account. Catalog recovered, but as soon as I selected the button to search the utility locks up.").AppendLine().AppendLine()
        strChangeLog.Append("15. ABO-319-46983 - customize client installer Use Locator not saved properly.").AppendLine().AppendLine()
        strChangeLog.Append("16. IAZ-459-23868 - Issue on RBS Server ODBC settings").AppendLine()
        strChangeLog.Append("    When converting RBS Database to SQL using DBConvert tool it has to write the DSN settings on User DSN. But it should be write on System DSN.").AppendLine().AppendLine()
        strChangeLog.Append("17. YZK-160-54423 - Full Image Backup set on RBS Utility is locked for deletion ").AppendLine()
        ' Item 17 ends the Server list.
        strChangeLog.Append("    Full Image Backup set should not be removed on RBS utility.").AppendLine().AppendLine()

        ' The web manager heading has a single AppendLine, so its rule prints directly below it.
        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  BBK-271-60252 - Change Request: Added customer User license agreement in Web Manager.").AppendLine()
        strChangeLog.Append("    license is not displayed during installation.").AppendLine().AppendLine()
        strChangeLog.Append("2.  SPU-474-59397 - Web Manager Client Locks.").AppendLine()
        strChangeLog.Append("    Log in to Web Manager and go to Accounts-User-Manage User and click on Remote Manage icon for any user and go to Client Locks Window. Full Image backup and VM backup Plug in is missing.").AppendLine().AppendLine()
        ' Item 3's title ends with two AppendLine calls, so each of its indented paragraphs prints
        ' after a blank line.
        strChangeLog.Append("3.  AMF-106-78226   Webmanager issues.").AppendLine().AppendLine()
        strChangeLog.Append("    When I do a fresh install of a 'Desktop' Client and have 'Simple Interface Disabled' in the Client its checked off but it's still showing under the Clients Options after install. If I shut down the client and restart it 'Simple Interface' is then disabled and not listed.").AppendLine().AppendLine()
        strChangeLog.Append("    After a fresh install I created a backup and when I run it, it hangs and it never completes. No error in the log file, had to end the process. When I run the second backup it works perfectly.").AppendLine().AppendLine()
        strChangeLog.Append("    When I select files to backup and save it, I then close the client and reopen it; the files I have selected are not saved. That's if I select them in the left hand windows. If I select them in the right hand window they will save then that will allow me to then select files in the left hand window and save them.").AppendLine().AppendLine()
        strChangeLog.Append("    Now no icon in the task tray anymore. Backup Schedule pops up down above the clock but the icon isn't there and even if you run the client it doesn't show up.").AppendLine().AppendLine()
        strChangeLog.Append("    Remove the Highlighted folders from the default backup set. Ex: C:/Users are highlighted.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Status Report not showing in Backup Status Chart.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Report not showing in web manager(SQL Database).").AppendLine().AppendLine()
        strChangeLog.Append("6.  RQC-265-78296 – Change Request :  Web Manager - Monthly discounted pricing.").AppendLine().AppendLine()
        strChangeLog.Append("    Project(Specifications):").AppendLine().AppendLine()
        strChangeLog.Append("    Custom changes to the web manager plan setup to allow 'Monthly discounted pricing' as per the commitment period.").AppendLine().AppendLine()
        strChangeLog.Append("7.  XNB-248-40276 – Guest account for Express Checkout.").AppendLine()
        strChangeLog.Append("    The problem Customers cannot Checkout unless they create a paypal account. Paypal response that there is a configuration missing on the shopping cart").AppendLine().AppendLine()
        strChangeLog.Append("8.  SCW-282-94521 - Executable Filename not working.").AppendLine()
        ' The quoted file names in this description are text. Nothing here builds any file.
        strChangeLog.Append("    Build Installer creates setup.exe all the time even though the customer tried to customized the exe name(example end users provide the installer name as 'xyz.exe', but the build installer create the exe as 'setup.exe'.").AppendLine().AppendLine()
        strChangeLog.Append("9.  UJT-552-41356 - Web Manager - Show client's version info.").AppendLine().AppendLine()
        strChangeLog.Append("10. YRL-544-46026 - WebManager - Building Installer based on their plan.").AppendLine().AppendLine()
        strChangeLog.Append("11. VPB-797-83921 - Added Notification Log in Web Manager's Reports window.").AppendLine()
        strChangeLog.Append("    New report added on Web manager which is used to shows the user Notification details.").AppendLine().AppendLine()
        strChangeLog.Append("12. SKD-189-53242 - Web Manager Remote Manage.").AppendLine()
        strChangeLog.Append("    If i make any changes on the Web Manager Remote Manage window and if i try to change it again it should show a message 'An update is already configured for this client, Do you want to change it '").AppendLine().AppendLine()

        'Portal-------------------------------------------------------------
        strChangeLog.Append("Partner Portal:").AppendLine()
        strChangeLog.Append("-------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  BBK-271-60252 - Use licence not displayed during setup in Portal.").AppendLine().AppendLine()
        strChangeLog.Append("2.  EST-166-22319 - Portal issue - Unable to save custom EULA.").AppendLine().AppendLine()
        ' A second label follows the fix entries in the same portal section and has its own rule.
        ' The section therefore has two lists, each starting at 1.
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        ' The wide gap after the number is a run of spaces inside the literal.
        strChangeLog.Append("1.                  Hotsite report for partner portal").AppendLine().AppendLine()
        strChangeLog.Append("2.                  Portal Connector Report for partner portal.").AppendLine().AppendLine()
        ' This release ends with three AppendLine calls, which leave two blank lines before the
        ' next header. The releases down to 11.10.000 end the same way.
        strChangeLog.Append("3.                  New Tool : Hotsite automation.").AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.10.004 ::").AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()

        ' In this release each component has separate new-feature and fix lists, and each list is
        ' numbered from 1.
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        strChangeLog.Append("1.  KBA-345-29568 - Reserved file names exclusion.").AppendLine().AppendLine()
        strChangeLog.Append("2.  PAK-401-47823 - Exchange login issue and / Automatic domain name retrieval.").AppendLine().AppendLine()
        strChangeLog.Append("3.  YZD-951-19692 - Client - Run as Administrator - Allow backup schedules.").AppendLine()
        strChangeLog.Append("    New option runas administrator included in rbsBMR.dll which is used to run the full image back without selecting runas administrator option manually.").AppendLine().AppendLine()
        strChangeLog.Append("4.  changes made to client authentication module to send the serial number.").AppendLine().AppendLine()
        strChangeLog.Append("5.  GEB-409-71187 – rbs auto upgrade fails on invoking rbsUpdate.exe from the client interface").AppendLine().AppendLine()
        strChangeLog.Append("6.  WVZ-750-18891 - BMR utility included into rbclient with latest updates. Now the utility have the ability to kill by self if the parent controls are not in process.").AppendLine().AppendLine()

        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        ' Item 1 is followed by lettered sub-items indented by four spaces. Each ends with two
        ' AppendLine calls, except where a sub-item continues on further lines.
        strChangeLog.Append("1.  OPB-300-92440 - Jordan issues with BMR and latest version.").AppendLine().AppendLine()
        strChangeLog.Append("    (a).Purging of old versions not working right in synch at end of jobFixed issues with purging module for Full image backup.").AppendLine().AppendLine()
        strChangeLog.Append("    (b).No ability to schedule Image job – controls are blanked out.Backup schedule options enabled for Full Image backup.").AppendLine().AppendLine()
        strChangeLog.Append("    (c).Restore log needs cleanup (re compression missing) Fixed and corrected the restore log for Full Image backup sets.").AppendLine().AppendLine()
        strChangeLog.Append("    (d).Catalog prep size recorded in backup.catalog.prepsize as 0 – should be size of image? Fixed. Vhd size will be updated in prep size column in Catalog table for Full Image backup.").AppendLine().AppendLine()
        ' Sub-item (e) ends with one AppendLine, so its continuation prints directly below it. The
        ' eight leading spaces there match the four-space indent plus the four characters of
        ' "(e).", so the text lines up.
        strChangeLog.Append("    (e).In logfile for 11.10 jobs, including Image backup, RcdID = session ID shows as 'blank' Fixed. ").AppendLine()
        strChangeLog.Append("        Full Image backup set and others backup sets generates RcdId as expected and shared across rbclient and rbs server.").AppendLine().AppendLine()
        ' Sub-item (f) has four continuation lines, and only the last of them adds a blank line.
        strChangeLog.Append("    (f).In logfile for 11.10 jobs, including Image backup, RcdID = session ID shows as 'blank' Fixed. ").AppendLine()
        strChangeLog.Append("        If cloud storage is unavailable for full image backup, then the session file left on the server should have appropriate error msg.").AppendLine()
        strChangeLog.Append("        This now works on non-full image job but is not working on full image jobs i.e., if cloud storage not available, diagnostic on server in session$info.ini file should be: Exception=…  (appropriate message).").AppendLine()
        strChangeLog.Append("        Again, this works on regular jobs where cloud is selected as destination, just not the Full Image Backup job Fixed.").AppendLine()
        strChangeLog.Append("        Loged clean up and appropriate messages written on backup log if the cloud location is missed.").AppendLine().AppendLine()
        ' The two paths quoted here print as written, backslashes included.
        strChangeLog.Append("2.  SDI-873-13257 - RBClient - Test Installing identical logins. Rbstoken.tlb is not registered properly also it refers to 'C:\Windows\System32' folder instead of 'C:Program Files\QuadaVio' folder. ").AppendLine()
        strChangeLog.Append("    It caused rbClient to unable to generate token data during Test Connection").AppendLine().AppendLine()
        strChangeLog.Append("3.  TOM-405-94809 - Simple interface, unable to save Admin login credentials in Windows task scheduler settings.").AppendLine().AppendLine()
        strChangeLog.Append("4.  VUA-801-97625 - Registration Wizard Failed. Error in frmBackupSet.LockOptions method caused skip the current method execution, its fixed.").AppendLine().AppendLine()
        strChangeLog.Append("5.  YPU-294-56254 - QuadaVio Tray icon not appears once the client is installed.").AppendLine().AppendLine()
        strChangeLog.Append("6.  SPE-746-84410 – All the existing backup sets are not loaded in backup set dropdown on Simple Interface application.").AppendLine().AppendLine()
        ' Item 7 is the last Client entry. The Server heading follows after one blank line.
        strChangeLog.Append("7.  EBN-671-24691 - Restore Change Location. : Folder structure  not created when the restore location changed on Restore interface.").AppendLine().AppendLine()
        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        strChangeLog.Append("1.  QXP-282-62306 - RBS Server - Add an Test Login.").AppendLine().AppendLine()
        strChangeLog.Append("2.  VVP-196-17544 - RBS Server- Add Foreign Login Feature.").AppendLine().AppendLine()
        strChangeLog.Append("3.  XYO-377-83536 - Backup set wise User Sessions Report.").AppendLine().AppendLine()
        strChangeLog.Append("4.  UNU-696-86568 - SQL Import / Export for Server Mirroring.").AppendLine().AppendLine()
        strChangeLog.Append("5.  ZME-851-78846 –Portal Connector.").AppendLine()
        strChangeLog.Append("    New feature added to monitor the rbs server and synchronize the rbs server data with our  portal server.").AppendLine().AppendLine()
        ' This label follows the last new-feature item with only that item's blank line above it.
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  IXZ-217-13456 - License Issue(Mac address is not updating correctly in rbspuid.rma).").AppendLine().AppendLine()
        strChangeLog.Append("2.  BJZ-981-77855 - Fix the Diagnostics for Client and Server").AppendLine().AppendLine()
        strChangeLog.Append("3.  JQC-292-20291  - Enotify issues on cloud backup.").AppendLine().AppendLine()
        strChangeLog.Append("4.  RBS Server DBConvert - schedules table not updating properly.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        strChangeLog.Append("1.  XYO-377-83536 - Web Manager, RBS Manager - Add Backup Set to User Sessions Report").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Updates made to fix IE 8 issues reported").AppendLine().AppendLine()
        strChangeLog.Append("2.  XRA-670-95360 - Advanced Mode option is not working if the installer is downloaded from the web manager. Client interface opens in the Simple Interface even if the Start Mode is set to 'Advanced'").AppendLine().AppendLine()

        'Portal-------------------------------------------------------------
        strChangeLog.Append("Partner Portal:").AppendLine()
        ' This portal rule is shorter than the portal rule in the release above. Each rule is an
        ' independent literal.
        strChangeLog.Append("---------------").AppendLine().AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Portal-> Admin Login ->Login Report ->Changes made in customer details page.").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  GUI Fixes in Software Updates Page(Download Button)").AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.10.003 ::").AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  SDI-873-13257: RBClient - Test Installing identical logins.").AppendLine()
        strChangeLog.Append("    Rbstoken.tlb is not registered properly also it refers to 'C:\Windows\System32' folder instead of 'C:\Program Files\QuadaVio' folder.").AppendLine()
        strChangeLog.Append("    It caused rbClient to unable to generate token data during Test Connection.").AppendLine().AppendLine()
        strChangeLog.Append("2.  VUA-801-97625  - Registration Wizard Failed.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  IXZ-217-13456 - Rbs server was not able to get the correct mac address from the server.").AppendLine()
        strChangeLog.Append("    Rbs server fixed it in rbsmgr.exe and rbs.exe.").AppendLine().AppendLine().AppendLine()
        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.10.002 ::").AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        ' The Client section of this release has one item.
        strChangeLog.Append("1.  BMR: If i select the drive on the left pane or right pane of the client interface and save the backup set selection goes off.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        ' Here the Server rule ends with a single AppendLine, so the label prints directly under
        ' it. In the Client section above, a blank line separates the rule from the label.
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  When I run the backup on RBS Server small window and RBS Manager window it shows ZERO FILES. See the attached screen shot.").AppendLine().AppendLine().AppendLine()
        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.10.001 ::").AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()
        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Exchange 2010 and Exchange 2013 - changed the log in method to use Server name Server name only and not the FULL FQDN.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Changes made to some language files in CalbeZo.dll").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  Text modified from 'License used' to 'Licesnces Used' in RBS Manager.").AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.10.000 ::").AppendLine()

        strChangeLog.Append("--------------------------------").AppendLine().AppendLine()

        'Client-------------------------------------------------------------
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine().AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        ' Item 1 has a title and five indented paragraphs. The title ends with one AppendLine and
        ' each paragraph with two, so the first paragraph follows the title directly and the rest
        ' are separated by blank lines.
        strChangeLog.Append("1.  FEO-526-63571  - Rbackup Client - BackUp and Restore NTFS permissions.").AppendLine()
        strChangeLog.Append("    Added a new option to backup NTFS permissions along with files and folders. While restoring the files with the client restore utility, the permissions for the files are applied automatically. Permission files will are shown as separate in the restore window.").AppendLine().AppendLine()
        strChangeLog.Append("    From the client advanced interface, When you select and folder (right click  - Include Permissions).").AppendLine().AppendLine()
        strChangeLog.Append("    Note: Permissions can only be restore (Applied back) ONLY to original location. You can even restore Only permissions, without  even restoring the actual folder.").AppendLine().AppendLine()
        strChangeLog.Append("    To restore folders along with the permission, please select 'with permissions option while you restore the folder to actual location.").AppendLine().AppendLine()
        strChangeLog.Append("    To restore ONLY folder permissions, with out actual folder restore Select 'Show permission files' and select appropriate date and restore only the folder permissions without actual folder restore.").AppendLine().AppendLine()
        ' The first description line of item 2 ends with one AppendLine, so the note on the next
        ' line joins it in one block.
        strChangeLog.Append("2.  SBR-845-10192 - VMBackup.").AppendLine()
        strChangeLog.Append("    New option provided for backup and restore the virtual machines. Only backup the VM ware workstation version should be greater than or equal to 8.0.").AppendLine()
        strChangeLog.Append("    Note:  Restore does not mount the VHD files, you need to manually mount it on VM ware instance.").AppendLine().AppendLine()
        strChangeLog.Append("3.  GVO-395-30525 - New exchange plugin integration and exchange 2013.").AppendLine()
        strChangeLog.Append("    Exchange server 2013 Mail level and database level  backup plug-in will appear on the client, when the client is installed on exchange 2013 machine.").AppendLine()
        strChangeLog.Append("    Note: Exchange sever should be updated to latest service pack.").AppendLine().AppendLine()
        strChangeLog.Append("4.  WIA-808-34200 - Dynamic Simple interface language settings.").AppendLine()
        ' Item 4 is a long procedure spread over many literals. It ends only at the line about
        ' setting the new language from the installer.
        strChangeLog.Append("    You can now localize quadavio client (Simple interface client) by customizing an .ini file. Here is the procedure").AppendLine().AppendLine()
        strChangeLog.Append("    Eg. To localize to client interface to  Russian language").AppendLine().AppendLine()
        strChangeLog.Append("    Create a new folder 'Russian' (RBS Server/Client/culture/'Russian') and just Copy  default 'English us.ini' from (RBS Server/client/culture/English US). Rename the ini file to 'Russian.ini' and covert all text in the ini to Russian language.").AppendLine().AppendLine()
        strChangeLog.Append("    Note: Do not localize the label names in the .ini file, just change the language text.").AppendLine().AppendLine()
        ' "Original" and "Localized" start at the same column. The ten leading spaces of the next
        ' literal equal the four-space indent plus the six characters of "E.g - ".
        strChangeLog.Append("    E.g - Original text - lblAdvanced =  Advanced").AppendLine()
        strChangeLog.Append("          Localized text - lblAdvanced = Optionen").AppendLine().AppendLine()
        strChangeLog.Append("    You can even send the customized ini to our tech support and have it verified by them.").AppendLine().AppendLine()
        strChangeLog.Append("    Go to client folder (RBS Server/client) and edit 'Culture.ini' and new language to the list and save it").AppendLine().AppendLine()
        ' The language names use one AppendLine each so they print as a tight list. Only the last
        ' name adds the blank line.
        strChangeLog.Append("    Russian").AppendLine()
        strChangeLog.Append("    English US").AppendLine()
        strChangeLog.Append("    French (Canadian)").AppendLine()
        strChangeLog.Append("    German").AppendLine()
        strChangeLog.Append("    Hungarian").AppendLine()
        strChangeLog.Append("    Italian").AppendLine()
        strChangeLog.Append("    Portuguese").AppendLine()
        strChangeLog.Append("    Spanish (Spanish)").AppendLine()
        strChangeLog.Append("    Swedish").AppendLine().AppendLine()
        strChangeLog.Append("    You can now set the new language from customize client installer (advanced tab) and build the client installer.").AppendLine().AppendLine()
        strChangeLog.Append("5.  MMQ-230-48559 - Full Image backup").AppendLine()
        strChangeLog.Append("    Sometimes called 'Bare Metal Restore' or BMR, this feature backs up an entire volume to a local drive, writing its backup file as a standard VHD file that can be directly mounted, if needed. This feature can restore its VHD file to bare metal (a brand new computer) making it bootable - an exact copy of the original volume.").AppendLine().AppendLine()
        strChangeLog.Append("    Full Image backup Procedure :").AppendLine().AppendLine()
        strChangeLog.Append("    Open the client in system administrator account (right click backups client - run a administrator). Select 'Full Image backup' backup set. Select the volumes. Click on schedule and select the backup Destination (Image backup location or local or cloud)- Click on Run - Run now.").AppendLine().AppendLine()
        strChangeLog.Append("    Full Image backup Restore procedure :").AppendLine().AppendLine()
        strChangeLog.Append("    Open the client restore interface and select 'Full Image Backup' - backup set and select 'Have disk' - Backup location and You can restore the volume as VHD or entire volume to original or different volume (Note the destination volume will be formatted and files will be restore in native format).").AppendLine().AppendLine()
        strChangeLog.Append("    Note: RBS Server side restore, disk restore, web restore will only have options to restore volumes as VHD.").AppendLine().AppendLine()
        strChangeLog.Append("6.  CAB-959-21134 - NETReady").AppendLine()
        strChangeLog.Append("    We have added a new option for scheduling backups called NetReady. When selected, the Client software will monitor the network connection and start a backup as soon as it finds the Internet. This was added to support laptops that travel and are connected only intermittently, and may not be left on overnight.").AppendLine().AppendLine()
        strChangeLog.Append("    'NETReady' backup set has no schedule. It does a backup (or prompts) when it finds Internet AND if the last backup time exceeds the interval (defined by NETReadyCheck registry key, default is 15 minutes). Interface changes for Simple Interface, RBS Manager's Customize client installer & Partner Portal’s BackupSets.").AppendLine().AppendLine()
        ' The registry block for item 6 prints as a tight group. The heading, key and value lines
        ' end with one AppendLine each, and the explanation line ends with two.
        strChangeLog.Append("    Registry Key").AppendLine()
        strChangeLog.Append("    [HKEY_LOCAL_MACHINE\SOFTWARE\FennoVik, Inc.\QuadaVio\Settings]").AppendLine()
        strChangeLog.Append("    'NETReadyCheck' – REG_SZ – '15'").AppendLine()
        strChangeLog.Append("    (NETReady check interval - Value in minutes; Default is 15 minutes)Functionality: This functionality is implemented in the system tray application (rbackup.exe).").AppendLine().AppendLine()
        ' The two flags below are indented eight spaces, under their four-space label.
        strChangeLog.Append("    Flags for NETReady:").AppendLine()
        strChangeLog.Append("        Prompt User").AppendLine()
        strChangeLog.Append("        Auto Begin when Connected").AppendLine().AppendLine()
        ' This unnumbered paragraph closes the new-feature list before the fix label.
        strChangeLog.Append("    Update to  Client restore interface : Client restore interface is updated to handle Full Image backup, NTFS file permissions. Additional filters added to make the restore much easier.").AppendLine().AppendLine()

        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  JQC-292-20291  - Cloud Backup Notification when Drive missing.").AppendLine()
        strChangeLog.Append("    Added option to send email to the client/user when destination is not reachable.").AppendLine().AppendLine()
        strChangeLog.Append("2.  VKA-766-85413 - XP Pro-Run-time error '521': Cannot open Clipboard (printing encryption key).").AppendLine()
        strChangeLog.Append("    Clip board error thrown from the Encryption form When the new user registration. Applied error handling to resolve the issue.").AppendLine().AppendLine()
        strChangeLog.Append("3.  HFJ-206-26628 - Catalog Synchronization with Purge deletes files from catalog when using cloud storage.").AppendLine()
        strChangeLog.Append("    Fixed the issues on Manual Synchronization update. Manual Sync will remove the entried from catalog table even though the files are exist in the Local or Cloud location. The issue only happens If the user select Local only or Cloud only as their backup location. Earlier, rbclient will scan only the server location to sync the catalog entries with the backup files. The new changes will scan the files from Local and Cloud location and do the synchronization").AppendLine().AppendLine()
        strChangeLog.Append("4.  AGQ-538-92080  - Restoring catalog from older version - Query errors.").AppendLine()
        strChangeLog.Append("    The issue will be on Web Restore or Server side restore utility, When the client is using the old version. Automatic db update option enabled for missing table variables in the current version. So that the user wont get the query error from Web/Server side restore.").AppendLine().AppendLine()
        strChangeLog.Append("5.  HVH-459-79172 - Restore Interface - Unable to connect to server Reported by Jordan Ellis.").AppendLine()
        strChangeLog.Append("    Resume the failed restore files when the server is re connected. Previously it will end the restore with errors and no option to resume error files.").AppendLine().AppendLine()
        strChangeLog.Append("6.  Exchange 2010 Issue - Err:424 Description: Object required.").AppendLine()
        strChangeLog.Append("    Fixed the error when connect to Exchange 2010 plug in.").AppendLine().AppendLine()
        strChangeLog.Append("7.  UAP-415-43266 - pop up message box stalls backups in RBCLIENT or RBSUPDATE.").AppendLine().AppendLine()
        strChangeLog.Append("8.  Default client is now throttled to 50MBPS.").AppendLine().AppendLine()
        strChangeLog.Append("9.  HGZ-943-47314 - Client - BitBackup Options Read-Only. Bit backup related options are disabled If the backup type is set to Full, increment or differential, these options should be enabled ONLY when the 'Bit backup' backup type is selected.").AppendLine().AppendLine()
        ' Item 10 ends the Client list. The Server heading follows after one blank line.
        strChangeLog.Append("10. Exchange 2010/2013 Mailbox selections had discrepancies in file inclusion/exclusions.").AppendLine().AppendLine()

        'Server-------------------------------------------------------------
        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine().AppendLine()
        ' Item 1's three continuation lines each end with one AppendLine, except the last.
        strChangeLog.Append("1.  Account group override for RBSServer(Account group byepass)").AppendLine()
        strChangeLog.Append("    For enable this feature Added Reg Key ::").AppendLine()
        strChangeLog.Append("    HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\ Settings").AppendLine()
        strChangeLog.Append("    OverrideAuth = True").AppendLine().AppendLine()
        strChangeLog.Append("2.  Change Request : Add a feature code to turn OFF the Registration Wizard on Rbs Manager. Client Registration Wizard on tools menu. will turn ON only the Feature set code 'WIZ' is set for the serial number.").AppendLine().AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  EEJ-467-27166 - RBS Server: not responding properly to the CUS feature code. (License Issue) Provider can able to customized their settings even the feature set code 'CUS' is disabled for them. Fixed the issue now.").AppendLine().AppendLine()
        strChangeLog.Append("2.  BPC-905-89238 - Change Credits to License").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fatal Error. (CODE: N100) Contact 'QuadaVio Systems'.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Failure in activation. Server will run normally for up to 3 days. Contact Technical Support to fix this.").AppendLine().AppendLine()

        'Web Manager-------------------------------------------------------------
        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        strChangeLog.Append("1.  XRQ-223-87422 - Unhandled exception has occurred in your application. (Alex Turner)").AppendLine()
        strChangeLog.Append("    The backup.mdb is not updated properly in web manager. It causes the client shows wrong information in print form.").AppendLine().AppendLine()
        ' Item 2's title line holds only its reference code. Its detail is on the indented line
        ' below.
        strChangeLog.Append("2.  YBP-749-43437").AppendLine()
        strChangeLog.Append("    (i) Allow user upgrade plans and 'allow user to degrade plans' removed from the user login. (ii) Removed time stamp from user login.").AppendLine().AppendLine()
        strChangeLog.Append("3.  BPC-905-89238 - Change Credits to License").AppendLine().AppendLine()

        'Portal-------------------------------------------------------------
        strChangeLog.Append("Partner Portal:").AppendLine()
        strChangeLog.Append("-------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()
        ' The portal list runs from 1 to 22. From item 10 the label stays four characters wide,
        ' "10. " against "1.  ".
        strChangeLog.Append("1.  XLR-685-39014 - Portal: Problems with the Software Updates function.").AppendLine()
        strChangeLog.Append("    Always show a message, 'YOU HAVE ALREADY DOWNLOADED THIS VERSION' for all users.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Backup Sets tab Local & Cloud options enabled based on the setup in Advanced tab.").AppendLine()
        strChangeLog.Append("    To Enable Local & Cloud options in Backup Sets tab, set Local path & Cloud path in Advanced tab.").AppendLine().AppendLine()
        strChangeLog.Append("3.  Status message not showing while creating 'New Backupset' in Backup Sets page.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Added locks for 'Cloud Services' in Options tab Client Locks.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Pause Mode showing twice in Options & Advanced tab. It’s now removed in Advanced tab.").AppendLine().AppendLine()
        strChangeLog.Append("6.  Disabled the 'Build Installer' button for the second time in Build Client Installer page.").AppendLine()
        strChangeLog.Append("    Build Installer button will be disabled once clicked, to avoid clicking again and again.").AppendLine().AppendLine()
        strChangeLog.Append("7.  Fixed the UI design issues, all textbox & all help image moves on mouse click in Branding tab.").AppendLine().AppendLine()
        strChangeLog.Append("8.  Options tab Start Mode not updated properly to Rbackup.reg file.").AppendLine().AppendLine()
        strChangeLog.Append("9.  Local Mirror & Cloud status not updated properly to clsetup.ini file.").AppendLine().AppendLine()
        strChangeLog.Append("10. BackupSet tab, warning message while disabling server keeps showing even after clicked Save button.").AppendLine().AppendLine()
        strChangeLog.Append("11. BackupSet tab, while Local System Account is checked the username & password field values should be cleared.").AppendLine().AppendLine()
        strChangeLog.Append("12. Maintain scroll position during post back of page, in all the pages.").AppendLine().AppendLine()
        strChangeLog.Append("13. MOJ-785-54642 - Portal: Login Report shows passwords for some users instead of serial numbers.").AppendLine().AppendLine()
        strChangeLog.Append("14. Changed text style '*Your first password is your serial number'.").AppendLine().AppendLine()
        strChangeLog.Append("15. Alignment problem in PartnerPortal - 'Your maintenance has expired! Renew Maintenance'.").AppendLine().AppendLine()
        strChangeLog.Append("16. 'Your maintenance has expired! Renew Maintenance.' Warning message issue on software upgrades page, reported by few customer. It’s fixed now.").AppendLine().AppendLine()
        strChangeLog.Append("17. Added  tracking code to Portal pages.").AppendLine().AppendLine()
        strChangeLog.Append("18. BPC-905-89238 - Change Credits to License.").AppendLine().AppendLine()
        strChangeLog.Append("19. Fixed Client Locks issue in Partner Portal’s Client Customization – Options page. Added new locks for 'VMbackup' & 'Full Image Backup' plugins.").AppendLine().AppendLine()
        strChangeLog.Append("20. SYR-935-35044 - Portal - Correct Spelling.").AppendLine().AppendLine()
        strChangeLog.Append("21. Fixed issues with downloads tab on Partner portal. It will now allow the files to be downloaded from Partner Portal.").AppendLine().AppendLine()
        strChangeLog.Append("22. Options added to make MSI version of client installer.").AppendLine().AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.9.4 ::").AppendLine()
        ' In this release the "FIXES :" label comes before the component headings, instead of
        ' under each of them.
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        ' The Client heading's rule ends with one AppendLine, so item 1 prints directly beneath
        ' it.
        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' Item 1 ends with two AppendLine calls, so a blank line separates its title from the
        ' description lines that follow. Those lines then print as one block.
        strChangeLog.Append("1.  ZJN-715-89396 - Exchange 2010 Mailbox backup issues.").AppendLine().AppendLine()
        strChangeLog.Append("    New Feature : Auto deduct Mail box sub folder : Exchange plug-in can automatically detect and backup new subfolders, included with a mail box ( If the mail box is included in the backupset), Which enables the users to exclusively restore a particular sub folder with a mailbox.").AppendLine()
        strChangeLog.Append("    This particular feature is turned off by default, as it increases the mail box scanning time by 10%, especially  a mail store with large number of mail box.").AppendLine()
        strChangeLog.Append("    To enable this feature set the below registry key").AppendLine()
        ' This key path is wrapped in single quotes. The same path appears again two lines below.
        strChangeLog.Append("    'SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server'").AppendLine()
        strChangeLog.Append("    'EInclude'  = 'True'").AppendLine()
        strChangeLog.Append("    You can now set the exchange plug-in to automatically scan and Include/ exclude the subfolders.").AppendLine()
        strChangeLog.Append("    'SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server'").AppendLine()
        strChangeLog.Append("    'RMBox'  = 'True'").AppendLine().AppendLine()

        ' The remaining Client items each have a title line with one AppendLine and one
        ' description line with two.
        strChangeLog.Append("2.  Fixes for 'EIB-913-15603 - Automatic updates for client'.").AppendLine()
        strChangeLog.Append("    Fix:  Changes has been made to force client to check for automatic updates from RBS Server, when the backups are scheduled under system account. Now there will be popup message, if there is new version of client software available.").AppendLine().AppendLine()
        strChangeLog.Append("3.  VKA-766-85413 - cannot print encryption certificate, new to 11.9.3, possibly due to rdpclip on system.").AppendLine()
        strChangeLog.Append("    Fix :  Run-time error'521' Rare cases client throws run time error while displaying the encryption key.").AppendLine().AppendLine()
        strChangeLog.Append("4.  GCF-254-52280 - SQL differential backups required. (reported by Jordan's).").AppendLine()
        strChangeLog.Append("    Fix : Sometimes SQL plug-in does not Honour the 'Roll forward threshold' settings and continue doing differential backup.").AppendLine().AppendLine()
        strChangeLog.Append("5.  LUE-378-78376 - when a network drive is disconnected from the windows explorer, it still shows up in the client advanced interface.").AppendLine()
        strChangeLog.Append("    When using the advanced interface, if enabled, there is a network drives dialog box. Once a drive is entered, its credentials are written to rbnetuse.ini. If you go back through the GUI dialog box and attempt to delete a drive no longer used, it appears to be deleted on the screen but is never deleted from the rbnetuse.ini file - so soon as the client is restarted, it reappears (Reported by Jordan).").AppendLine()
        strChangeLog.Append("    Fix:   when a network drive is disconnected from the windows explorer, it still shows up in the client advanced interface.").AppendLine().AppendLine()
        strChangeLog.Append("6.  OGE-294-45738 - System State and Active Directory purge settings").AppendLine()
        strChangeLog.Append("    Fix: System state and Active directory plugins now Horner the backup sets purge and retention settings.").AppendLine().AppendLine()
        strChangeLog.Append("7.  [OMH-737-58387] - Handling more than 256 Char file path Issue for Backup").AppendLine()
        strChangeLog.Append("    Fix:: Client can now backup and restore files which exceeds 256/259 Characters windows Limitation.").AppendLine().AppendLine()
        strChangeLog.Append("8.  [GAM-643-55700] - More than 256 char path files are-restored to original location.").AppendLine()
        strChangeLog.Append("    New feature : Quadavio client can now handle file and folder combined length more than 256 char. Client can now backup and restore to original location ( even the original location cannot be accessed by windows explorer).").AppendLine().AppendLine()
        strChangeLog.Append("9.  [NGD-169-90464] - Client side Restore issues with AES 256 encryption files").AppendLine()
        strChangeLog.Append("    Fix: Rare cases of client side restore failure on AES 256 Encryption.").AppendLine().AppendLine()
        ' Item 10 has two spaces after its period. "10.  " is five characters against four for "1.
        ' ", so its text starts one column later than items 1 to 9.
        strChangeLog.Append("10.  CJF-621-64855 - Adding albanian language for simple interface").AppendLine()
        strChangeLog.Append("    New Feature : Quadavio client (Simple interface) now supports Albanian language.").AppendLine().AppendLine()


        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' The Server list of this release runs from 1 to 10.
        strChangeLog.Append("1.  WMZ-283-61086 - Web and Disk Restore utilities (calbezo.exe).").AppendLine()
        strChangeLog.Append("    Fix :  Rare cases Web and disk restore utilities fail to work on new machine.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fixes for 'EMT-662-87305 - Send Diags'").AppendLine()
        strChangeLog.Append("    Fix : Send diagnostics from the client has been updated to sent complete log, along with session information directly to RBS technicians.").AppendLine().AppendLine()
        ' The arrow in this title is two hyphens and a greater-than sign typed into the literal.
        strChangeLog.Append("3.  KSM-270-49689 --> RBackup - Add a setting for HARD QUOTA.").AppendLine()
        strChangeLog.Append("    New feature : Now particular account group can be set to hard quota (RBS Manager - Accounts - Edit particular account), RBS Server will not accept backups once the quota of that client exceeds.").AppendLine().AppendLine()
        strChangeLog.Append("4.  CQS-726-82231 - License file not created automatically").AppendLine()
        strChangeLog.Append("    Fix: Changes made in RBS Server license authentication module to speed up authentication process.").AppendLine().AppendLine()
        strChangeLog.Append("5.  HFL-732-67457 - Fixes. Account Group disable/enable issued on Enotify").AppendLine()
        strChangeLog.Append("    Fix : In case of multitenant email notifications, when  you set 'Use portal service' for any of account group, all the account group notifications use the portal SMTP service instead of their own SMTP service.").AppendLine().AppendLine()
        strChangeLog.Append("6.  CMI-709-50574 - RBS reports to show size of backup in 'Local' and 'Cloud'.").AppendLine()
        strChangeLog.Append("    New feature : RBS Manager  now reports Local and cloud backup details (New column  added to  User summary, user session and user quota)").AppendLine().AppendLine()
        strChangeLog.Append("7.  [NGD-169-90464]: Server side Restore issues with AES 256 encryption files.").AppendLine()
        strChangeLog.Append("    Fix : Rare cases of RBS Server restore failure on  AES 256 encryption type.").AppendLine().AppendLine()
        strChangeLog.Append("8.  FZR-397-36535 - RBSManager and WebManager - Removing client token data from RBSManager database.").AppendLine()
        strChangeLog.Append("    New Feature :  You can now authorize reinstall of  particular client or clients in particular client account group for reinstallation. Only authorized client can reinstall using the same credentials (RBS Manager - Accounts - edit user - reinstall ).").AppendLine().AppendLine()
        strChangeLog.Append("9.  [GAM-643-55700] - Server side restore More than 256 char path files are-restored to original location.").AppendLine()
        strChangeLog.Append("    New feature :  RBS Server side restore can now handle file and folder combined length more than 256 char. You can now restore to original location (even the original location cannot be accessed by windows explorer).").AppendLine().AppendLine()
        ' A VB string literal may end with a backslash, because the backslash does not escape the
        ' closing quote. It prints as written.
        strChangeLog.Append("10.  JCT-397-59170 - Rbs Manager - Inhibit writing installers into \client\").AppendLine()
        strChangeLog.Append("    Fix: RBS Manager now restricts creating client installers on to default client installer directory (C:/programfiles/RBS Server/Client).").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' The web manager list here runs from 1 to 17. Each item has a title line and at least one
        ' description line.
        strChangeLog.Append("1.  KVE-514-33762 - Restore Agent").AppendLine()
        strChangeLog.Append("    New feature – Files names for Web Restore Agent executable  can be customized by editing webconfig file.").AppendLine()
        ' This configuration snippet is plain text for the reader; nothing parses it here. Its
        ' attribute values use single quotes, like the other quoted phrases in these literals.
        strChangeLog.Append("    In WebConfig <add key='WebRestoreExeName' value='WebRestore' />").AppendLine().AppendLine()
        strChangeLog.Append("2.  WGM-988-18738 - Web Manager - Standardize Account Name / Partner Name.").AppendLine()
        strChangeLog.Append("    Fix: Partner name is standardized though out the multitenant version of web manager.").AppendLine().AppendLine()
        strChangeLog.Append("3.  KZO-305-19232 - Rbackup Hosting Portal (Lee's VH System) - Remove Email Server configuration.").AppendLine()
        strChangeLog.Append("    New features : Multitenant  admin can now exclusively allow partners to use their own SMTP settings.").AppendLine().AppendLine()
        strChangeLog.Append("4.  BWS-255-30075 - Rbackup Hosting Portal + Web Manager - Remove ABOUT menu choice.").AppendLine()
        strChangeLog.Append("    Fix : 'Help - About' options removed from multitenant  partners login.").AppendLine().AppendLine()
        strChangeLog.Append("5.  KLT-357-11809 - Web Manager Multitenant - Add option to download help file.").AppendLine()
        strChangeLog.Append("    New feature : Multitenant partners can now upload their own custom made help files for their users.").AppendLine().AppendLine()
        strChangeLog.Append("6.  TDW-757-66151 - Web Manager Multitenant + VH - Remote Helpdesk fixes.").AppendLine()
        strChangeLog.Append("    Fix : Remote help desk options removed for multitenant partner logins.").AppendLine().AppendLine()
        strChangeLog.Append("7.  REP-467-23974 - Reseller Portal (VH System) - Change Help Link Completed.").AppendLine()
        strChangeLog.Append("    New feature : New reseller portal help link added to multitenant help.").AppendLine().AppendLine()
        ' Item 8 has nine description lines, each ending with one AppendLine except the last.
        strChangeLog.Append("8.  XMB-464-30162 - Fixing Web Manager Issues.").AppendLine()
        strChangeLog.Append("    Fix : Removed Payment Gateway option while creating account group in Web Manager.").AppendLine()
        strChangeLog.Append("    Fix : Email address duplication for account group log in.").AppendLine()
        strChangeLog.Append("    Fix : Removed Buy now from trial plan.").AppendLine()
        strChangeLog.Append("    Fix : Validation for company name field to allow alpha numeric characters.").AppendLine()
        strChangeLog.Append("    Fix : Multitenant partners gateway shows more than two gateway options.").AppendLine()
        strChangeLog.Append("    Fix : Rare cases 'Allow payment gateway' Option fail to save correctly while creating new partner.").AppendLine()
        strChangeLog.Append("    Fix : In multitenant mode, sometimes partners  plans gets mixed up and shows for all users.").AppendLine()
        strChangeLog.Append("    Fix : MB to GB conversion in plans page.").AppendLine()
        strChangeLog.Append("    Fix : Disabled Bill Me Later option for Non-E-Commerce plugin user.").AppendLine().AppendLine()
        ' Item 9's description continues with a registry path and a default value. The three lines
        ' end the item together.
        strChangeLog.Append("9.  SVO-521-45609 - Quota Conversion.").AppendLine()
        strChangeLog.Append("    Fix : Web manager quota calculation (MB - GB) is based on RBS Server registry value").AppendLine()
        strChangeLog.Append("    HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\RBSMgr").AppendLine()
        strChangeLog.Append("    'QuotaCon' default value is '1000'").AppendLine().AppendLine()
        strChangeLog.Append("10. YTJ-280-80994 - Default Backup set Deletion.").AppendLine()
        strChangeLog.Append("    Fix : Default backup set cannot be deleted from webmanager").AppendLine().AppendLine()
        strChangeLog.Append("11. OCG-929-25132 - Web Manager + Lee's VH System, changes 10/7/13 (1).").AppendLine()
        strChangeLog.Append("    Fix : Minor design changes made in multitenant 'Plans setup'").AppendLine().AppendLine()
        strChangeLog.Append("12. BIR-409-51617 - Web Manager - Add a File Transfer Feature.").AppendLine()
        strChangeLog.Append("    New feature : RBS tech remote support in build in to web manager. When authorized by the service provider, rbs tech can remotely login to web manager and debug the settings.").AppendLine().AppendLine()
        strChangeLog.Append("13. UFN-718-23487 - Email notification.").AppendLine()
        strChangeLog.Append("    Fix : Design changes made to display messages.").AppendLine().AppendLine()
        strChangeLog.Append("14. FZR-397-36535 RBSManager and WebManager - Removing client token data from RBSManager database.").AppendLine()
        strChangeLog.Append("    New features : When user logs in to web manager and clicks on 'Reinstall tab' webmanager will auto approve the reinstall.").AppendLine().AppendLine()
        strChangeLog.Append("15. HTG-503-68342 - Web Manager - Graphics Import problems.").AppendLine()
        strChangeLog.Append("    Fix : Problems uploading the graphics to web manager  ( created by RBS partner portal ) is fixed.").AppendLine().AppendLine()
        strChangeLog.Append("16. XBP-855-65602 - Web Manager Design Issues").AppendLine()
        strChangeLog.Append("    Fix : Design changes made to enhance the performance in IE, chrome and Firefox.").AppendLine().AppendLine()
        strChangeLog.Append("17. HXG-289-79134 - Web manager issues.").AppendLine()
        ' Item 17 ends the web manager list. The portal heading follows after one blank line.
        strChangeLog.Append("    Fix : Rare cases the web manager client  customizations (especially backup set) not been updated properly.").AppendLine().AppendLine()

        strChangeLog.Append("Partner Portal:").AppendLine()
        strChangeLog.Append("-------------------------").AppendLine()

        ' Portal items 2 and 3 have no description line, so their titles end with two AppendLine
        ' calls.
        strChangeLog.Append("1.  DKA-299-45638 - Portal - Display more characters of comments.").AppendLine()
        strChangeLog.Append("    Made changes to allow more characters under COMMENTS.").AppendLine().AppendLine()
        strChangeLog.Append("2.  SKI-675-67852 - Partner Portal - Add an HTML Area to serve pictures for email notifications.").AppendLine().AppendLine()
        ' Item 3 is the last Append of this release. The next header prints after one blank line.
        strChangeLog.Append("3.  QDC-463-99124 - Partner Portal - ticket.aspx broken.").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.9.3 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()


        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' This entry puts a web address and a question inside parentheses. All of it is text in
        ' one literal.
        strChangeLog.Append("1.  New : When the serial number activation failed, the user will get a new message(Are you moving the RBackup Server from another computer?) with Yes/No button. The user will be redirected to the URL(http://www.vendor.example/move-license.htm) If the user click the Yes button.").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' A sub-label with its own rule introduces the design list inside the web manager section.
        strChangeLog.Append("UI-Design Changes:").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        ' Items here use one space after the period for every number. "1. " is three characters
        ' and "10. " is four, so two-digit items start their text one column later.
        strChangeLog.Append("1. Fixed all the design issues in WebManagerSetup Page.").AppendLine().AppendLine()
        strChangeLog.Append("2. Fixed all the design issues in WebRestore page(in IE).").AppendLine().AppendLine()
        strChangeLog.Append("3. Fixed all the design issues in About page(in IE).").AppendLine().AppendLine()
        strChangeLog.Append("4. Fixed all the design issues in CustomizeClientInstaller's CustomizeHelpDesk page(in IE).").AppendLine().AppendLine()
        strChangeLog.Append("5. Fixed all the design issues in NewAccount page(Controls width alignment).").AppendLine().AppendLine()
        strChangeLog.Append("6. Fixed all the design issues in AccountGroups page(PageSize alignment).").AppendLine().AppendLine()
        strChangeLog.Append("7. Fixed all the design issues in EditAccountGroups page(Controls width).").AppendLine().AppendLine()
        strChangeLog.Append("8. Fixed all the design issues in NewUser page(Controls width alignment).").AppendLine().AppendLine()
        strChangeLog.Append("9. Fixed all the design issues in EditUser page(Controls width alignment).").AppendLine().AppendLine()
        strChangeLog.Append("10. Fixed the design issue in UserListing Report's Email field.").AppendLine().AppendLine()
        strChangeLog.Append("11. Fixed all the design issues in UsageSummary Report.").AppendLine().AppendLine()
        strChangeLog.Append("11. Fixed all the design issues in ExecutiveSummary Report.").AppendLine().AppendLine()
        strChangeLog.Append("12. Fixed all the design issues in EMailNotification Log page.").AppendLine().AppendLine()
        strChangeLog.Append("13. Fixed all the design issues in WebMonitor page.").AppendLine().AppendLine()
        strChangeLog.Append("14. Fixed all the design issues in AdvancedClientOptions page.").AppendLine().AppendLine()
        strChangeLog.Append("15. Fixed all the design issues in EMail Notification page.").AppendLine().AppendLine()
        strChangeLog.Append("16. Fixed all the design issues in Setup - Properties page.").AppendLine().AppendLine()
        strChangeLog.Append("17. Fixed all the design issues in CustomizeClientInstaller's Branding page.").AppendLine().AppendLine()
        strChangeLog.Append("18. Fixed all the design issues in CustomizeClientInstaller's Branding - MoreAdvancedOptions page.").AppendLine().AppendLine()
        strChangeLog.Append("19. Fixed all the design issues in CustomizeClientInstaller's AdvancedCustomization page.").AppendLine().AppendLine()
        strChangeLog.Append("20. Fixed all the design issues in CustomizeClientInstaller's ClientOptions page.").AppendLine().AppendLine()
        strChangeLog.Append("21. Fixed all the design issues in CustomizeClientInstaller's BackupSets page.").AppendLine().AppendLine()
        strChangeLog.Append("22. Fixed all the design issues in SignUp page.").AppendLine().AppendLine()
        strChangeLog.Append("23. Fixed all the design issues in Coupons page.").AppendLine().AppendLine()
        strChangeLog.Append("24. Fixed all the design issues in Plans page.").AppendLine().AppendLine()
        strChangeLog.Append("25. Fixed all the design issues in DownloadHelpFiles page.").AppendLine().AppendLine()
        ' Item 26 ends the design list. A rule and a second sub-label follow.
        strChangeLog.Append("26. Fixed all the design issues in Reports - Usage Summary, User Session, User Quota, Disk Resources, Transaction, User Listing & Executive SUmmary Report.").AppendLine().AppendLine()

        ' This rule ends with one AppendLine, so the sub-label prints directly under it.
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("Functionality(Issues):").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        ' The items in this list end with a single AppendLine each, so they print one per line
        ' with no blank lines between them.
        strChangeLog.Append("1. Empty the textbox values while clicking clear in PaymentGatewaySetup page.").AppendLine()
        strChangeLog.Append("2. Removed time-stamp and to show only date in DiskResources Report's LastBackupDate column.").AppendLine()
        strChangeLog.Append("3. Fixed issue while clicking export to excel in ExecutiveSummary Report.").AppendLine()
        strChangeLog.Append("4. Fixed the issue in Transaction Report, set default value to Date filed on page load.").AppendLine()
        strChangeLog.Append("5. Fixed the issue, showing coupon menu & Transaction Report in AccountGroup's login when E-Commerce is disabled.").AppendLine()
        strChangeLog.Append("6. Fixed the issue, deleting customization files while deleting a Partner(VHS version).").AppendLine()
        strChangeLog.Append("7. Fixed the issue in Save settings based on AccountGroupwise in EMailNotification page.").AppendLine()
        strChangeLog.Append("8. Fixed the issue in showing plans in BuyNow page(VHS version).").AppendLine()
        strChangeLog.Append("9. Fixed the issue in label name(VHS Version) in Forgot Password page.").AppendLine()
        ' The text contains a period and a single quote inside parentheses. Both print as ordinary
        ' characters.
        strChangeLog.Append("10. Fixed the issue in SignUp page to allow period(.) in Username filed and allow single quotes(') to FirstName, LastName, Address, city & state fiels.").AppendLine()
        strChangeLog.Append("11. Fixed the issue in ExecutiveSummary Report to show data in datewise descending order.").AppendLine()
        ' The last item also ends with a single AppendLine. The next release header therefore
        ' prints on the very next line, with no blank line above it.
        strChangeLog.Append("12. Fixed the issue in showing Welcome User & WebManager Logs in WebMonitor page.").AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.9.2 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' Reference codes in this release appear in parentheses, at the end or in the middle of an
        ' entry. They are plain text.
        strChangeLog.Append("1.  Fix : Issues with rbClient Personal edition(Simple Interface). (ISZ-446-83489) Files are not backup from My Pictures, My videos, My Music if the client edition is Personal. File selection are not allowed on Simple interface if the client edition is personal.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix : Delete From Server is not working for bit backup(ZWP-427-88671)").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fix : Delete From server not removing records from catalog if large files are selected for delete(LIR-196-39691)").AppendLine().AppendLine()
        strChangeLog.Append("4.  Fix : rbsUpdate screen not open on on rbClient, this is related to Portal upgrade issue(POI-168-25774)").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix : RBackup - STOP SUSPENDED CLIENTS FROM HAMMERING THE SERVER(GED-464-44548) Stop the rbclient, If the client failed to connect the server for long time").AppendLine().AppendLine()
        strChangeLog.Append("6.  Fix : Purge issue reported by Jordan(Error Invalid procedure call).").AppendLine().AppendLine()
        strChangeLog.Append("7.  Fix : Decryption error while loading Simple interface, if the client built from web manager").AppendLine().AppendLine()
        ' Item 8 ends the Client list.
        strChangeLog.Append("8.  Fix : Text changes on Generate Key for Blowfish encryption").AppendLine().AppendLine()

        ' In this release the heading names the manager component instead of the server. Headings
        ' are free text.
        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()
        ' Item 1 ends with two AppendLine calls, so its indented paragraphs each print after a
        ' blank line.
        strChangeLog.Append("1. New : Add support for Monthly Credits licensing model (INK-743-39460).").AppendLine().AppendLine()
        ' The leading spaces in these continuation lines are part of the literals. They are what
        ' line the text up under item 1.
        strChangeLog.Append("         Check the creditbalance variable on startup, and periodically, at least once a day. When creditbalance is zero, stop the server and display a message that it's out of credits, with a button to order more. ").AppendLine().AppendLine()
        strChangeLog.Append("         Here is the text of the messagebox: Your Server has run out of credits and cannot continue. Would you like to buy more credits?").AppendLine().AppendLine()
        ' This paragraph contains a web address. It is only printed as part of the text.
        strChangeLog.Append("         If YES, browse to: http://vendor.example/shop/buycredits.htm, If NO, halt the Server.").AppendLine().AppendLine()
        strChangeLog.Append("2. New : Provide an option to store the Enotify settings(WMail.ini, EmailSettings.ini) in specific account folder, if the 'UseAccount' registry key value is 'True'").AppendLine().AppendLine()
        strChangeLog.Append("3. Fix : Failure notification not working (UYQ-227-71174)").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        strChangeLog.Append("1.  Fix : Added new option, 'Use Portal Mail Service' in Email Notification page.(EJT-306-70725)").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix : Changed the digitally sign all EXE's from SignCode to SignTool.(ZSZ-441-91972).").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fix : Fixed design issues in, EMail Notification, Build Installer & Edit User pages.").AppendLine().AppendLine()
        strChangeLog.Append("4.  Fix : Fixed text issue, from 'Accounts' to 'Partner' in partner(VHS) login.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix : Added more detailed logs in WebMonitor & some other error prone pages").AppendLine().AppendLine()
        strChangeLog.Append("6.  Fix : Fixed the issue in the Web Manager’s Plans page, the maximum Quota & Trial Days limit for trial plan is set based on the value in the license file and fixed the validation issues on the same page.").AppendLine().AppendLine()
        strChangeLog.Append("7.  Fix : Web page alignments on all user report pages").AppendLine().AppendLine()

        strChangeLog.Append("Partner Portal:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' The portal list of this release runs from 1 to 18.
        strChangeLog.Append("1.  COG-494-30383 - Portal - issues with Icons preview").AppendLine().AppendLine()
        strChangeLog.Append("2.  MGE-937-32960 - Portal - Customize Installer's temp folders and files are not cleared.").AppendLine().AppendLine()
        strChangeLog.Append("3.  XOB-604-63473 - Portal - Add READ Comments to Public Download Area.").AppendLine().AppendLine()
        strChangeLog.Append("4.  VIN-182-51922 - Portal - rbsicon.exe not properly exiting.").AppendLine().AppendLine()
        strChangeLog.Append("5.  LTH-914-75158 - Portal - Add a switch for Use Registration Wizard").AppendLine().AppendLine()
        strChangeLog.Append("6.  IRZ-521-20902 - Portal - Raise the upload file size limit for file sharing for admins.").AppendLine().AppendLine()
        strChangeLog.Append("7.  FKU-402-23101 - New changes on Portal registration wizard - Images tab.").AppendLine().AppendLine()
        strChangeLog.Append("8.  QTD-447-40074 - Image conversion is not working in Registration wizard and Icon").AppendLine().AppendLine()
        ' Item 9 uses a tab and a space where its neighbours use two spaces. With tab stops every
        ' 8 columns its text starts at column 9, against column 4 for the others.
        strChangeLog.Append("9.	 TDS-350-32027 - Portal - Add a new item to the User Details").AppendLine().AppendLine()
        strChangeLog.Append("10. MRZ-480-93583 - need to change the regwizard alignment in partner portal").AppendLine().AppendLine()
        strChangeLog.Append("11. KAY-144-10455 - Partner portal image conversion issues on Registration wizard").AppendLine().AppendLine()
        strChangeLog.Append("12. XQJ-949-81231 - Added the ability to assign, 'Account Group Number' to the installers built in Customize Client Installer's Options tab.").AppendLine().AppendLine()
        strChangeLog.Append("13. LTH-914-75158 - Added new switch, 'Registration Wizard' to Customize Client Installer's page.").AppendLine().AppendLine()
        strChangeLog.Append("14. OHD-671-21277 - Add Build Installer Button to Backup Sets tab.").AppendLine().AppendLine()
        strChangeLog.Append("15. IMB-311-12021 - Portal - Set Some Defaults - IMMEDIATE NEED PLEASE.").AppendLine().AppendLine()
        strChangeLog.Append("16. NSD-881-48452 - Trail warning message customization on Portal and Web Manager.").AppendLine().AppendLine()
        strChangeLog.Append("17. POI-168-25774 - Poral upgrade.").AppendLine().AppendLine()
        strChangeLog.Append("18. OSJ-872-98697 - Portal changes.").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.9.1 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        strChangeLog.Append("1.  Fix : SQL bitbackup not working properly, always running full backup").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix : Rbclient loops on VSS open file backup").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fix : Files are not getting backup for Default backupset in Personal Edition").AppendLine().AppendLine()
        strChangeLog.Append("4.  Fix : Run Estimator is not working properly").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix : Delete from Server is not delete from catalog when upgrade from older version").AppendLine().AppendLine()
        ' Item 6 ends the Client list.
        strChangeLog.Append("6.  Fix : Trial Account Expires Alert message modified").AppendLine().AppendLine()

        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' Manager items use one space after the period.
        strChangeLog.Append("1. Issue with Email Notification, Issue with getting SMTP details from ini files").AppendLine().AppendLine()
        strChangeLog.Append("2. Add a new option called Trial Account expires on ENotify.").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        strChangeLog.Append("1.  Fix : Changed the default TestURL for paypal.").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix : Added WMSetup.ini to save paypal's Test & Live URL's.").AppendLine().AppendLine()
        strChangeLog.Append("3.  Fix : Logged the paypal exceptions to web manager log.").AppendLine().AppendLine()
        strChangeLog.Append("4.  New : Added the new style of look for paging in ini editor's grid view control.").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix : Update the 'default language setting on the client software' issue in Customize client installer when choosing spanish (or) dutsch").AppendLine().AppendLine()
        ' This item is the last Append of the release. The two blank source lines after it add
        ' nothing.
        strChangeLog.Append("6.  Fix : Added new notification('Trail Notification') template for customization to web manager's Email notification.").AppendLine().AppendLine()


        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.9.0 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' The Client list here runs from 1 to 18.
        strChangeLog.Append("1.  Fix : Delete files from server sometimes goes on infinite loop, if the  file is already removed from the backed up location ( manually). Also, added missing files information in the log file(Delete Log_'timestamp')").AppendLine().AppendLine()
        strChangeLog.Append("2.  Fix : Rbclient sometimes hangs on restore interface, if the  file is not available in specific location ( Server, local, cloud). Also, added missing files information in the log file ( Restorelog_'time stamp')").AppendLine().AppendLine()
        strChangeLog.Append("3.  New : More information added to Delete Log (location and detailed error if any)").AppendLine().AppendLine()
        strChangeLog.Append("4.  New : More information added to Restore log (location and detailed error, if any)").AppendLine().AppendLine()
        strChangeLog.Append("5.  Fix : 'Error: 13 Description:Type mismatching LoadQueues' with NoEncryption & NoCompression fixed").AppendLine().AppendLine()
        strChangeLog.Append("6.  New Feature :   'Location' Filter added to Delete Interface. Which will allow you to specifically search and delete files from backed up location. Drop down values are 'All/Local /Cloud /Server'. Files are listed in Delete interface, based on the drop down value").AppendLine().AppendLine()
        strChangeLog.Append("7.  New Feature :  'Location' Filter added to Restore Interface.  Which will allow you to specifically search and restore files from backed up location. Drop down values are 'All/Local /Cloud /Server'. Files are listed in Restore interface, based on the drop down value").AppendLine().AppendLine()
        strChangeLog.Append("8.  Fix:  Sometimes SQL Plug-in Always perfom Full backup, irrespective of backup type").AppendLine().AppendLine()
        strChangeLog.Append("9.  Fix:  Sometimes duplicate database entries are added, when SQL root is selected.").AppendLine().AppendLine()
        strChangeLog.Append("10. Fix:  SQL plug-in backup ( especially bit backup type) does not clear the temp folders, ever if the backup is successful.").AppendLine().AppendLine()
        strChangeLog.Append("11. Fix: Sometimes Personal Edition locks are not updated properly.").AppendLine().AppendLine()
        strChangeLog.Append("12. Fix : In some backup jobs, especially when the root drive is selected for backup, auto select  identifies some of file types, which are not part of 'Include list'.").AppendLine().AppendLine()
        strChangeLog.Append("13. Fix:  Rare cases, temp files are not  cleared after backup and restore.").AppendLine().AppendLine()
        strChangeLog.Append("14. Fix:  Directory junction files are handled separately and duplicate entries are removed during the scan process.").AppendLine().AppendLine()
        strChangeLog.Append("15. Fix:  Enhancements made to  Exchange 2010 Mailbox Level plug-in to import mailbox more efficiently and multiple validity checks are made.").AppendLine().AppendLine()
        strChangeLog.Append("16. Fix:  Time out issues with Exchange 2010 mail box (Especially with mailbox more than 4GB) are handled with separate timers, you can increase the times as per the  mail box size.").AppendLine().AppendLine()
        strChangeLog.Append("17. Fix: Mode detailed  Exchange backup information are added to backup log.").AppendLine().AppendLine()
        ' Item 18 ends the Client list. The manager heading is appended directly after it.
        strChangeLog.Append("18. Fix:  Roll forward Threshold values added to SQL plug-in interface to initiate full SQL Database  backup.").AppendLine().AppendLine()
        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        strChangeLog.Append("1. Fix: Issues with RBS Server side restore and disk restore  ( with NO Encryption and No Compression ) Is fixed").AppendLine().AppendLine()
        strChangeLog.Append("2. Fix: Rare cases of ENotify  errors dude to validation is fixed.").AppendLine().AppendLine()
        strChangeLog.Append("3. Fix: Updates made to RBS Server license to handle, license updated failures.").AppendLine().AppendLine()
        strChangeLog.Append("4. Fix: Updates made to Remote Manage window to get the latest client settings.").AppendLine().AppendLine()
        strChangeLog.Append("5. Fix:  Issues in converting the Trial users to live is fixed, also Live users cannot be converted to Trial account.").AppendLine().AppendLine()
        strChangeLog.Append("6. Fix: In correct Backup Success email contents (example, Number of files selected, Number of files prepared, Number of files transferred)").AppendLine().AppendLine()
        ' Item 7 puts a tab after its period instead of a space.
        strChangeLog.Append("7.	New option added in RBS Manager 'Use Portal Mail Service' to use portal email settings for email notification.").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' Several web manager items put a tab and a space after the period. The rest use two
        ' spaces.
        strChangeLog.Append("1.  New : Admin and account group login are now made Multi lingual").AppendLine().AppendLine()
        strChangeLog.Append("2.	 New :  Admin can now set portal default language and can restrict users to default language").AppendLine().AppendLine()
        ' Items 3 to 5 and 7 to 9 carry no label after the number. Each is still numbered and
        ' printed as its own paragraph.
        strChangeLog.Append("3.	 Admin Panel - Admin panel - Setup - Web manager setup - Other settings").AppendLine().AppendLine()
        strChangeLog.Append("4.	 'Default language' - Web manager admin can set portal default language.").AppendLine().AppendLine()
        strChangeLog.Append("5.  'Allow users to set language preferences' -  check this option and select the languages, that admin want the customers to use").AppendLine().AppendLine()
        strChangeLog.Append("6.  New : Language Translator is added to edit and change the text of all the pages.  Multilingual module can now accept new languages and customers can edit and change the entire site").AppendLine().AppendLine()
        strChangeLog.Append("7.	 Login in to web manager Admin Panel - Admin panel - Setup - Web manager setup - Other settings").AppendLine().AppendLine()
        strChangeLog.Append("8.  'Show language translator' -  when this option is changed, entire site ( all the pages) will have a 'Translate' button on the top right coroner, which can be used to edit and translate the  content of that page").AppendLine().AppendLine()
        strChangeLog.Append("9.	 Also, you can go to 'Language translator' from Setup - Web manager Setup - Language translator.").AppendLine().AppendLine()
        strChangeLog.Append("10. New:  You can now add any number of  'New Languages' and translate all the pages . To add new language login to web manager admin panel - Setup - Web manager - Setup - Language translator - 'Add new language' , using 'Language translator' you and now edit and translator all the pages to new language").AppendLine().AppendLine()
        strChangeLog.Append("11. Fix:    'Unable to load settings' with Edit user page").AppendLine().AppendLine()
        strChangeLog.Append("12. Fix :  Rare issue fixed  'Unable to download client installer'  while building new client installer").AppendLine().AppendLine()
        strChangeLog.Append("13. Fix:  Minor design changes made in Web Manager Monitor page").AppendLine().AppendLine()
        strChangeLog.Append("14. Fix:  Fixed Web manager reporter issues, all the reports are more organized and displayed in proper order.").AppendLine().AppendLine()
        ' Item 15 ends the release.
        strChangeLog.Append("15. Fix: Minor aliment issues fixed in the web manager reports").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.7.8 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' The Client list runs from 1 to 23. Only items 21 to 23 carry a label after the number.
        strChangeLog.Append("1. Fixed the Upgrade issue in rbClient via clsetup.ini file").AppendLine().AppendLine()
        strChangeLog.Append("2. NoEncryption & NoCompression in both rbClient & Restore.").AppendLine().AppendLine()
        strChangeLog.Append("3. Purge/ Retention changes for local/cloud.").AppendLine().AppendLine()
        strChangeLog.Append("4. Simple interface multi language support.").AppendLine().AppendLine()
        strChangeLog.Append("5. New Delete interface on 11.7.3 - Retrieve before delete?.").AppendLine().AppendLine()
        strChangeLog.Append("6. Excp: 58 (frmBackupSet.TransferSpecial. Excp: 58 File already exists).").AppendLine().AppendLine()
        strChangeLog.Append("7. Directory Junctions").AppendLine().AppendLine()
        strChangeLog.Append("8. Exp: 13 Type mismatch on frmBackupSet.BCExchPSBackup").AppendLine().AppendLine()
        strChangeLog.Append("9. Text not shown properly for non English languages on Copy to Disk").AppendLine().AppendLine()
        strChangeLog.Append("10. Restore interface should support multilingual.").AppendLine().AppendLine()
        strChangeLog.Append("11. Delete interface should support multilingual.").AppendLine().AppendLine()
        strChangeLog.Append("12. Native client registration and key screen made multilingual").AppendLine().AppendLine()
        strChangeLog.Append("13. BUG REPORT - synch 'replace perm' code throws exceptions").AppendLine().AppendLine()
        strChangeLog.Append("14. Bug Report - 11.7.8 (Beta 2) - Delete files from server GUI function may infinite loop").AppendLine().AppendLine()
        strChangeLog.Append("15. Log message skipped for the following, POServer=true and backupset location not server").AppendLine().AppendLine()
        strChangeLog.Append("16. Unable to create network share when temp path changed in Exchange 2010").AppendLine().AppendLine()
        strChangeLog.Append("17. Each file is deleted, it remains in the File Progress Dialog box.").AppendLine().AppendLine()
        ' The runs of spaces inside this entry are kept as typed.
        strChangeLog.Append("18. frmBackupSet.PurgeSetDetails()      Excp: 53    File not found Reported by Jordan").AppendLine().AppendLine()
        strChangeLog.Append("19. Server and Cloud do not stay in synchronization Reported by Jordan").AppendLine().AppendLine()
        strChangeLog.Append("20. If the files are deleted manually from the backup location and if the files are deleted using DFS option at the bottom it shows as 'Delete in Progress'.").AppendLine().AppendLine()
        strChangeLog.Append("21. Fix : update to Delete progress window to make it similar to Restore progress window").AppendLine().AppendLine()
        strChangeLog.Append("22. Fix : Removed 'Blank backup set' from default client installer").AppendLine().AppendLine()
        strChangeLog.Append("23. Fix :  Back setup creation  'SAVE AS'  menu selection fails to duplicate the backup location selections").AppendLine().AppendLine()

        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' Manager items in this release have no label after the number.
        strChangeLog.Append("1. Licensing Server upgrade").AppendLine().AppendLine()
        strChangeLog.Append("2. RBS Manager SQL Integration.").AppendLine().AppendLine()
        strChangeLog.Append("3. Quota Issues.").AppendLine().AppendLine()
        strChangeLog.Append("4. ENotify. Validation issue in failed notification.").AppendLine().AppendLine()
        strChangeLog.Append("5. NoEncryption & NoCompression option provided in RBS Manager.").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()

        ' Items 2 to 4 here use a tab after the period, while items 1 and 5 use a space.
        strChangeLog.Append("1. Fixed the PayPal issue").AppendLine().AppendLine()
        strChangeLog.Append("2.	Fixed the issue in edit account group page").AppendLine().AppendLine()
        strChangeLog.Append("3.	New option 'Display on Buy Now Page' provided in Plans page. Default value 'True'").AppendLine().AppendLine()
        strChangeLog.Append("4.	Design issue on IE9 fixed for Customization and Branding page.").AppendLine().AppendLine()
        strChangeLog.Append("5. Web Manager Mutiligual for User login").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.7.7 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Server:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        ' Each of the short releases from here down to 11.7.4 has one component and a single item.
        ' Each item ends with two AppendLine calls.
        strChangeLog.Append("1. RBS Manager's monitor issue(User log is not refreshed. Because of rcdid fix screwed up)").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.7.6 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        strChangeLog.Append("1. ActiveX component can't create object(Reported by Dana). RBClient is not opened").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.7.5 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        strChangeLog.Append("1. rbregwiz.dll's version no is not updated correctly").AppendLine().AppendLine()

        '=============================================================
        'for next history
        strChangeLog.Append("Change Log for Release 11.7.4 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Manager:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()

        strChangeLog.Append("1. rbregwiz.dll's version no is not updated correctly").AppendLine().AppendLine()

        ' This header follows the previous release with only the blank line left by that release's
        ' last entry.
        strChangeLog.Append("Change Log for Release 11.7.3 ::").AppendLine()
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("FIXES :").AppendLine()
        strChangeLog.Append("-------").AppendLine().AppendLine()

        strChangeLog.Append("RBS Client:").AppendLine()
        strChangeLog.Append("-----------").AppendLine()
        ' The Client list of this release runs from 1 to 29.
        strChangeLog.Append("1. Restoring the file and file from local mirror end up restoring the file and deleting the file from the local mirror location.").AppendLine().AppendLine()
        strChangeLog.Append("2. Escrow files are not deleted from client location(C:\Program File\QuadaVio) at the end of backups.").AppendLine().AppendLine()
        strChangeLog.Append("3. New Delete files from server interface had 'Restoring files from...' during this operation. Corrected this in the new Delete files from server interface.").AppendLine().AppendLine()
        strChangeLog.Append("4. Corrected error 'Differential Integrity of the database failed, Performing FULL backup' while performing SQL DB plugin backup.").AppendLine().AppendLine()
        strChangeLog.Append("5. Message Box at the end of backup to Local/Cloud/Copytodisc was not showing the destination location. Due to which message box popped up anonymously. Fixed the issue with both escrow file transfer and message box.").AppendLine().AppendLine()
        ' Item 6 and its two log-level lines end with one AppendLine each, except the last, so the
        ' three lines print as a single block.
        strChangeLog.Append("6. Writes original file size of each file transferred  during backup.").AppendLine()
        strChangeLog.Append("   Log Level - 1  - Detailed - Original file size").AppendLine()
        strChangeLog.Append("   Log Level - 2 - Verbose - Compressed file size").AppendLine().AppendLine()
        ' The angle-bracketed folder name is text. Nothing here puts a user name into it.
        strChangeLog.Append("7. Hardcoded folder name <LM_username>  removed while choosing Local Mirror path.").AppendLine().AppendLine()
        strChangeLog.Append("8. Added the missing forward slash(/) while creating the Local & Cloud backup location.").AppendLine().AppendLine()
        strChangeLog.Append("9. Files not transferred to Copy-to-disk location when the backup location combination is set as Local Mirror/Cloud Location/Copy-to-Disk.").AppendLine().AppendLine()
        strChangeLog.Append("10. Fixed the error: frmBackupset.transferspecial Excp 53 file not found while backup the files.").AppendLine().AppendLine()
        strChangeLog.Append("11. Fixed the error:  frmBackupSet.TransferSpecial.  Excp: 58 File already exists.").AppendLine().AppendLine()
        strChangeLog.Append("12. Copy to disk backup from simple interface backs up to RBS Server.").AppendLine().AppendLine()
        strChangeLog.Append("13. If the destination path(Cloud or Local or both) is unavailable, the session & backup log file still showing files transferred.").AppendLine().AppendLine()
        strChangeLog.Append("14. It creates 2x CB_<client name> folder while changing the cloud backup path.").AppendLine().AppendLine()
        strChangeLog.Append("15. Backup log shows Local Mirror while backing up to Cloud location.").AppendLine().AppendLine()
        strChangeLog.Append("16. Backing up only to Local/Mirror location Prompts message 'Not Backing up to Server could limit restore ability of service provider'.").AppendLine().AppendLine()
        strChangeLog.Append("17. Added colon (:) in the backup log between log level.").AppendLine().AppendLine()
        strChangeLog.Append("18. Delete files from server interface progress screen shows deleted percentage instead of restore percentage.").AppendLine().AppendLine()
        strChangeLog.Append("19. Enabling restore and delete files from server option for filenames with single quote.  Fixed the errors in the log files.").AppendLine().AppendLine()
        strChangeLog.Append("20. Default prompt for loading marked files in delete files from server option was fixed.").AppendLine().AppendLine()
        strChangeLog.Append("21. Files marked to delete show up in the restore interface as marked for deletion and Files marked to restore was showing up in the Delete files interface.").AppendLine().AppendLine()
        strChangeLog.Append("22. Files marked for deletion/restore is not saved when opening the restore/Delete interface.").AppendLine().AppendLine()
        ' Item 23 spans four literals, and each ends with one AppendLine. Item 24 therefore prints
        ' directly under the last of them, with no blank line.
        strChangeLog.Append("23. Cloud/local backup message box at the end of backup about the backup completion and backup location can be Enabled/disabled using the registry setting below:").AppendLine()
        strChangeLog.Append("    HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings\CLMESG").AppendLine()
        strChangeLog.Append("    CLMESG - True  - Message box pop up Enabled").AppendLine()
        ' The thirteen leading spaces equal the width of "    CLMESG - " in the line above, so
        ' "False" lines up under "True".
        strChangeLog.Append("             False - Message box pop up Disabled(Default value)").AppendLine()
        strChangeLog.Append("24. Unable to restore the files from local mirror after upgrade the client to the latest version.").AppendLine().AppendLine()
        ' Item 25 is followed by an indented configuration block. The block's first line ends with
        ' one AppendLine, so the path example prints beneath it.
        strChangeLog.Append("25. By default client contacts RBS Server for authentication to restore files from Cloud/Mirror.").AppendLine().AppendLine()
        ' These configuration lines, including the bracketed section names, print verbatim. A
        ' blank line separates the local variant from the cloud variant.
        strChangeLog.Append("    'Override.ini' location = 'Client install disk:\RestoreControlOverride\Override.ini").AppendLine()
        ' This literal ends with two AppendLine calls, so a blank line separates the location note
        ' from the local-mirror instructions.
        strChangeLog.Append("    (If client is installed in C:\Drive, C:\RestoreControlOverride\Override.ini)").AppendLine().AppendLine()
        strChangeLog.Append("    To restore from Local Mirror Location").AppendLine()
        strChangeLog.Append("    Override.ini should contains the following information").AppendLine()
        strChangeLog.Append("    [Restore]").AppendLine()
        strChangeLog.Append("    Local=True").AppendLine()
        strChangeLog.Append("    LocalPath=Local backup location").AppendLine().AppendLine()
        strChangeLog.Append("    Override.ini should contains the following information").AppendLine()
        strChangeLog.Append("    [Restore]").AppendLine()
        strChangeLog.Append("    Cloud=True").AppendLine()
        strChangeLog.Append("    CloudPath=Cloud backup location").AppendLine().AppendLine()
        strChangeLog.Append("26. Fixed the window size issue while enabling the NetReady option in scheduler page.").AppendLine().AppendLine()
        ' Item 27 and its message line print as one block.
        strChangeLog.Append("27. Prompt warning dialog box, while disabling local/cloud path globally.").AppendLine()
        strChangeLog.Append("    Message : Please disable local mirror option from following backup sets.").AppendLine().AppendLine()
        strChangeLog.Append("28. Upgrading the client to the latest version changes the local and cloud path.").AppendLine().AppendLine()
        strChangeLog.Append("29. Once the cloud option is locked using client locks not able to unlock the cloud.").AppendLine().AppendLine()

        ' This heading names manager and server together, with two spaces before the ampersand.
        ' The older release below uses the same heading text.
        strChangeLog.Append("RBS Manager  & Server:").AppendLine()
        strChangeLog.Append("----------------------").AppendLine()
        strChangeLog.Append("1. Even if the cloud option is disabled  on RBS Server it is enabled on the client.").AppendLine().AppendLine()
        strChangeLog.Append("2. If we lock the cloud option under client locks(Tools--Customize Client Installer) manually under client locks tab, this option is still available under Advanced tab.").AppendLine().AppendLine()
        strChangeLog.Append("3. Unable to set quota for new user. Added text box to enter the desired quota for user and drop down for choosing between GB and MB. Quota value can also be set to unlimited.").AppendLine().AppendLine()
        ' Item 4's title and its eight detail lines each end with one AppendLine until the last.
        ' The whole item prints as one block.
        strChangeLog.Append("4. Quota Issues").AppendLine()
        strChangeLog.Append("    Not able to change the quota value on user details window.").AppendLine()
        strChangeLog.Append("    After upgrade the RBS server all the quota values change to 0(ZERO) on User Details and Accounts details window.").AppendLine()
        strChangeLog.Append("    If the Account group quota is set to 50 GB and the user quota is set to 49 GB.  And when I tried to change the account group quota to 30 GB, I am able to save but it should not. This bug is from 11.2.4 version.").AppendLine()
        strChangeLog.Append("    Registry setting :").AppendLine()
        strChangeLog.Append("    Location : HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\ RBSServer\RBSMgr(64 bit)").AppendLine()
        strChangeLog.Append("    HKEY_LOCAL_MACHINE\SOFTWARE\ FennoVik, Inc.\ RBSServer\RBSMgr (32 bit)").AppendLine()
        strChangeLog.Append("    String : QuotaCon").AppendLine()
        strChangeLog.Append("    Values : 1000 --> Default").AppendLine().AppendLine()
        strChangeLog.Append("5. Cloud lock option is enabled for unavailable serial number on Customize Installer window, but in the client locks cloud is disabled (it shows correctly).").AppendLine().AppendLine()

        ' This rule ends with one AppendLine, so the first item prints directly under it.
        strChangeLog.Append("Web Manager:").AppendLine()
        strChangeLog.Append("------------").AppendLine()

        strChangeLog.Append("1. Client locks showing incorrectly for Personal & Desktop editions clients.").AppendLine().AppendLine()
        strChangeLog.Append("2. Fixed the issue in quota calculation, it calculates based on the registry key 'QuotaCon' settings now.").AppendLine().AppendLine()
        ' Item 3 is the last entry before the separator of equals signs.
        strChangeLog.Append("3. Requested dialog box warning and making user acknowledge that not backing up to Server could limits restore ability of service provider").AppendLine().AppendLine()

        ' This rule of "=" characters marks off the older releases that follow from those above.
        ' The same rule closes the log at the end.
        strChangeLog.Append("============================================================================").AppendLine().AppendLine()


        'for next history

        strChangeLog.Append("Change Log for Release 11.7.0 ::").AppendLine()

        ' The rule, the label and the label's rule each end with one AppendLine, so item 1 prints
        ' directly under them with no blank lines.
        strChangeLog.Append("--------------------------------").AppendLine()
        strChangeLog.Append("NEW FEATURE :").AppendLine()
        strChangeLog.Append("-------------").AppendLine()
        strChangeLog.Append("1. Cloud Service").AppendLine()
        strChangeLog.Append("    New feature included for Backup and Restore files. Provides a new option to backup the files to cloud location and restore the files from cloud location.").AppendLine().AppendLine()
        ' The "Registry Setting:" blocks in this release start at column 0, outside the item
        ' indentation.
        strChangeLog.Append("Registry Setting:").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings\CS").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings\CSPath").AppendLine().AppendLine()
        strChangeLog.Append("Message box will popup once the backup set will complete for Cloud, Local and Copy to Disk.").AppendLine()
        strChangeLog.Append("Registry Setting:").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings\CLMESG").AppendLine()
        ' The gap after the key name is a tab character inside the literal.
        strChangeLog.Append("CLMESG	- True(Message box not shown)").AppendLine()
        ' With tab stops every 8 columns, "True" above starts at column 10: six letters, a tab to
        ' column 8, then "- ". The ten spaces here put "False" at column 10 too, and other tab
        ' widths break the alignment. Three AppendLine calls then leave two blank lines before
        ' item 2.
        strChangeLog.Append("          False(Default value and Message box should appear)").AppendLine().AppendLine().AppendLine()
        strChangeLog.Append("2. Cloud Service can be initiated from command prompt.").AppendLine()
        strChangeLog.Append("Command line for cloud service:").AppendLine()
        ' The square-bracketed parts of these command lines are text. Nothing here runs a command.
        strChangeLog.Append("[rbClient.exe path] run").AppendLine()
        strChangeLog.Append("Note : cloud service should be already set for this backup set (Client - Scheduler - cloud service)").AppendLine()
        strChangeLog.Append("or").AppendLine()
        strChangeLog.Append("Note : cloud service should be already set for this backup set (Client - Scheduler - cloud service)").AppendLine()
        strChangeLog.Append("[rbClient.exe path] cs [BackupSetName]").AppendLine().AppendLine().AppendLine()
        strChangeLog.Append("3. Added a option to choose the backup locations(server, local or cloud service) for every backup set. By default will be RBS Server.").AppendLine()
        ' The bullet at the start of these lines is a non-ASCII character kept exactly as written.
        strChangeLog.Append("    • Provides a option for Local path and Cloud service path.").AppendLine()
        strChangeLog.Append("    • If the path is stored, Local and Cloud Service options should be enable in the Backup Schedule window.").AppendLine()
        strChangeLog.Append("    • Run Backup set will work based on the schedule settings.(If Local & Server are selected, backup set will be stored in Server and Local path).").AppendLine().AppendLine().AppendLine()
        strChangeLog.Append("4. Added new interface for Delete files from server.").AppendLine()
        strChangeLog.Append("    New interface included for Delete files from Server and which will support greater than 255 characters. Replaced the old VB interface with a faster Dotnet version(Will be faster)").AppendLine()
        strChangeLog.Append("Registry Setting:").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings\ DFSVer").AppendLine()
        strChangeLog.Append("0 --> Old Interface").AppendLine()
        strChangeLog.Append("1 --> Default and New Interface").AppendLine().AppendLine().AppendLine()
        strChangeLog.Append("5. Convert Ms Access Database to SQL Server.").AppendLine()
        strChangeLog.Append("    New Installer created for converting quadavio server database (Rbs.mdb) to Sql Server 2005").AppendLine().AppendLine()
        strChangeLog.Append("Registry Setting:").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\Settings\DBUser").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\Settings\DBPass").AppendLine()
        strChangeLog.Append("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\Settings\DBType").AppendLine().AppendLine().AppendLine()
        ' Item 6 is followed by a sample configuration. Its two-space indent sets the sample lines
        ' apart from the text at column 0 around it.
        strChangeLog.Append("6. Restore control over ride").AppendLine()
        strChangeLog.Append("Client can restore files from local/cloud path without RBS Server authentication.").AppendLine().AppendLine()
        strChangeLog.Append("User should manually create a new file 'OverRide.ini' in 'C:\Restorecotroloverride' location").AppendLine().AppendLine()
        strChangeLog.Append("OverRide.ini should contains the following information").AppendLine()
        strChangeLog.Append("  [Restore]").AppendLine()
        strChangeLog.Append("  Auth=True").AppendLine()
        ' Both paths end with a backslash right before the closing quote, which VB keeps as
        ' ordinary text.
        strChangeLog.Append("  LocalPath=D:\25092012\testLocal\").AppendLine()
        strChangeLog.Append("  CloudPath=D:\25092012\testCloud\CBackup\").AppendLine()
        ' The same setting line appears again below, where its three digits are explained.
        strChangeLog.Append("  BackupLocation=010").AppendLine().AppendLine()
        strChangeLog.Append("  If Auth=True, Restore files without RBS Server authentication").AppendLine()
        strChangeLog.Append("  If Auth=False, Restore files with RBS Server authentication").AppendLine().AppendLine()
        strChangeLog.Append("  BackupLocation=010").AppendLine()
        ' Read with the two lines after it, each digit of BackupLocation stands for one location
        ' in the order server, local, cloud. For example, "010" selects local only.
        strChangeLog.Append("  First digit is for Server True/False").AppendLine()
        strChangeLog.Append("  Second digit is for Local True/False").AppendLine()
        strChangeLog.Append("  Third digit is for Cloud True/False").AppendLine()
        ' This example closes item 6 and the new-feature list, with a blank line before the long
        ' rule.
        strChangeLog.Append("For example, If 010 means files to be restored from the local path specified in Override.Ini file.").AppendLine().AppendLine()

        ' These long dash rules split the 11.7.0 release into its new-feature lists and the lists
        ' of other changes that follow. They are longer than the component rules used elsewhere.
        strChangeLog.Append("----------------------------------------------------------------------------").AppendLine().AppendLine()

        strChangeLog.Append("Web Manager New Features:").AppendLine()
        strChangeLog.Append("-------------------------").AppendLine().AppendLine()
        strChangeLog.Append("1. When a monitor service stops, it sends email to the service providers. An option is provided in Setup – Web manager Setup page.").AppendLine().AppendLine()
        strChangeLog.Append("2. Multiple servers can be added at the client side.").AppendLine()
        strChangeLog.Append("   New feature added for service provider to add multiple IP Address and names to show up on monitor page. This option is available in Setup – Web manager Setup page.").AppendLine().AppendLine()
        strChangeLog.Append("3. Cloud Service feature is added.").AppendLine().AppendLine()
        strChangeLog.Append("4. No Encryption and compression level are added.").AppendLine().AppendLine()
        strChangeLog.Append("5. Restart RBS, if it is stopped.").AppendLine()
        ' The number of seconds in this paragraph is text. No timer exists in this method.
        strChangeLog.Append("   Web manager will check the status of 'RBS.exe' in every 15 seconds, If the status is  failure will restart RBS service, this will continue until predefined number is reached. The number will be mentioned in the RBSWebmanager settings, after which email alert will be send if the RBS service failure. Once the status of RBS service will change to success again 'RBS Server running' email will be send.").AppendLine().AppendLine()
        strChangeLog.Append("----------------------------------------------------------------------------").AppendLine().AppendLine()


        ' This label has no colon and ends with one AppendLine, so the heading below prints on the
        ' next line.
        strChangeLog.Append("FIXES").AppendLine()
        ' This heading is followed by three AppendLine calls, which leave two blank lines before
        ' the first item.
        strChangeLog.Append("RBS Manager  & Server:").AppendLine().AppendLine().AppendLine()
        ' Each item in this list has a title line and an indented line starting with three spaces.
        ' The indented line ends the item with two AppendLine calls.
        strChangeLog.Append("1. Enhance the Server Send Diagnostics").AppendLine()
        strChangeLog.Append("   Send diagnostics in RBS Server contains enhanced features like number of credits used, number of Clients, amount of storage space used, all registry settings.").AppendLine().AppendLine()
        strChangeLog.Append("2. Remove prompt in Customize Client Installer").AppendLine()
        strChangeLog.Append("   Prompt message have been modified as per the specimen in Client Installer window.").AppendLine().AppendLine()
        strChangeLog.Append("3. No support file path > 255 char").AppendLine()
        strChangeLog.Append("   Filename truncated in restore window if the file name length exceeds 255 character and cannot restore that file also.").AppendLine().AppendLine()
        strChangeLog.Append("4. Do not Allow to value manually on RBS Manager").AppendLine()
        strChangeLog.Append("   When creating an account group, if Unlimited is checked for Quota, do not allow entering a quota value.").AppendLine().AppendLine()
        ' The figures in this entry are text. The method does no unit conversion.
        strChangeLog.Append("5. Quota issue – 1000 B = 1 KB").AppendLine()
        strChangeLog.Append("   With this version, while creating a new account group or a user, 1 kilobyte will be equal to 1024 bytes for quota.").AppendLine().AppendLine()
        strChangeLog.Append("6. Quota value should not exceed in New user creation. It should be less than or equal to the value assigned into the account group").AppendLine()
        strChangeLog.Append("   While creating a user, if you manually change the quota value greater than the current quota, it gets changed.").AppendLine().AppendLine()
        strChangeLog.Append("7. New Account Group should be appears in New User window.").AppendLine()
        strChangeLog.Append("   On a new user window, it doesn’t populate the previously created account group.").AppendLine().AppendLine()
        strChangeLog.Append("8. Email HTML templates(Recheck)").AppendLine()
        strChangeLog.Append("   Added/Remove some fields from the html templates as per the requestor.").AppendLine().AppendLine()
        strChangeLog.Append("9. Added the compressed file size for every file in backup log.").AppendLine()
        strChangeLog.Append("   Enhancement: While run the backup set File size of compressed files are included into the backup set log.").AppendLine().AppendLine()
        ' For items 1 to 9, "1. " is three characters, so the three-space indent of the detail
        ' lines lines up with the item text. From item 10, "10. " is four characters, and the
        ' detail lines start one column to the left of the text.
        strChangeLog.Append("10. Fixed the pause button issue in Backup progress page.").AppendLine()
        strChangeLog.Append("   Problem : The very first time that I pushed the pause button, it paused. Subsequent runs, I cannot even get the pause button to activate.").AppendLine().AppendLine()
        strChangeLog.Append("11. Fixed the Windows task scheduler issue").AppendLine()
        strChangeLog.Append("   Problem : Multiple task scheduler jobs  are created for difference account. All task scheduler jobs executed at the same time").AppendLine()
        strChangeLog.Append("   Solution: Checking the task scheduler entries While save the backup set with different account.").AppendLine().AppendLine()
        ' Item 12's title ends with two AppendLine calls, so a blank line separates it from its
        ' registry lines.
        strChangeLog.Append("12. Native Size").AppendLine().AppendLine()
        strChangeLog.Append("   Registry setting:").AppendLine()
        strChangeLog.Append("   HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\RBSMgr").AppendLine()
        strChangeLog.Append("   Keyname - SwitchNativeSize").AppendLine()
        strChangeLog.Append("   value - True/False").AppendLine()
        strChangeLog.Append("   Default value - false").AppendLine().AppendLine()
        ' This long rule separates the manager and server list from the client list.
        strChangeLog.Append("----------------------------------------------------------------------------").AppendLine().AppendLine()
        ' The Client heading here ends with two AppendLine calls, so a blank line sits between it
        ' and item 1.
        strChangeLog.Append("RBS Client:").AppendLine().AppendLine()
        strChangeLog.Append("1. RBClient: Exchange 2010 Mailbox Issues").AppendLine()
        strChangeLog.Append("   Added Save button to the Exchange login window. Root level mailboxes are not working.").AppendLine()
        strChangeLog.Append("   Added file include/exclude.").AppendLine().AppendLine()
        strChangeLog.Append("2. Exchange 2010 MB config does not create network share when temp path changed.").AppendLine().AppendLine()
        strChangeLog.Append("3. Runtime Error: Overflow (6) on startup").AppendLine()
        strChangeLog.Append("   Problem: Runtime errors have been logged while run the backup set.").AppendLine()
        ' The data type names in this description are text.
        strChangeLog.Append("   Solution: In the preparation stage of running backup set progress, system is retrieving count of record from catalogue table. While assign the count to the local variable issue have been logged. Local variable data type have been changed to Currency. Previously It was Integer.").AppendLine().AppendLine()
        strChangeLog.Append("4. Max file size exceeded hangs").AppendLine()
        strChangeLog.Append("   If one of the files in the seed backup exceeds that amount then the backup itself will ultimately hang the client.").AppendLine().AppendLine()
        strChangeLog.Append("5. Re-use of Session IDs (RcdID) causes incorrect Reporting.").AppendLine()
        strChangeLog.Append("   While cancel the backup, the  Rcd ID will be duplicated. ").AppendLine()
        strChangeLog.Append("   Registry setting:").AppendLine()
        ' The registry path and its value lines each end with one AppendLine until the last value
        ' line.
        strChangeLog.Append("   HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FennoVik, Inc.\RBSServer\Settings\ResetRcdID").AppendLine()
        strChangeLog.Append("   0 --> Default and Previous Version").AppendLine()
        strChangeLog.Append("   1 --> RcdID new fix").AppendLine().AppendLine()
        strChangeLog.Append("----------------------------------------------------------------------------").AppendLine().AppendLine()
        ' The web manager section is the last component of the oldest release and has two items.
        strChangeLog.Append("Web Manager:").AppendLine().AppendLine()
        strChangeLog.Append("1. Issue fixed regarding to validation in zip code.").AppendLine().AppendLine()
        ' Item 2 is the last entry before the closing separator.
        strChangeLog.Append("2. The client is not installing using simple interface it always starts with advanced interface.").AppendLine().AppendLine()
        ' The closing "=" rule with its two AppendLine calls is the last text appended. The
        ' returned text therefore ends with a blank line.
        strChangeLog.Append("============================================================================").AppendLine().AppendLine()

        ' This returns the field itself, not a copy, so the caller and strChangeLog share the
        ' builder until the next call replaces the field.
        Return strChangeLog
    End Function

End Class
