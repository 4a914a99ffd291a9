''' <summary>
''' Defines, as Friend string constants, the key names under which settings are stored and looked up
''' at presentation, slide and shape level, plus a list separator and a few identity values. Every
''' key is a full literal that begins with the same text held in ccTagPrefix. Most keys then have a
''' group word such as SHAPETEXT, SHAPEIMAGE or SHAPEMETER, followed by a setting name, so keys for
''' one kind of shape read together. Each key is written out in full rather than built from
''' ccTagPrefix, so editing ccTagPrefix alone changes none of them. Several keys are the leading
''' text of longer ones, so reading these entries needs whole-key comparison, not prefix matching.
''' </summary>
Module modTags
    ''' <summary>
    ''' A single line-feed character; a list joined with it splits back into the same items only
    ''' when no item itself contains a line feed.
    ''' </summary>
    Friend Const ccTagSeparator As String = vbLf

    ''' <summary>
    ''' Ends in a space, and every key below starts with exactly this text, so a StartsWith test
    ''' against it separates these keys from any others; ccProductName and ccVersion are values, not
    ''' keys, and do not start with it.
    ''' </summary>
    Friend Const ccTagPrefix As String = "PRESENTATIONPOINT DATAPOINT "
    ''' <summary>
    ''' Plain values rather than keys; ccVersion holds the text "2", not a number, so compared as
    ''' text a value such as "10" would order before it.
    ''' </summary>
    Friend Const ccProductName As String = "DataPoint"
    Friend Const ccVersion As String = "2"

    ''' <summary>
    ''' Named without the ccTag part but formed like the keys: the common prefix followed by one
    ''' setting word.
    ''' </summary>
    Friend Const ccSlideUpdateControl As String = "PRESENTATIONPOINT DATAPOINT SLIDEUPDATECONTROL"

    ''' <summary>
    ''' These five keys carry no group word; each is the common prefix plus a single setting word,
    ''' so those words alone must stay distinct.
    ''' </summary>
    Friend Const ccTagProductName As String = "PRESENTATIONPOINT DATAPOINT PRODUCTNAME"
    Friend Const ccTagProductCode As String = "PRESENTATIONPOINT DATAPOINT PRODUCTCODE"
    Friend Const ccTagVersion As String = "PRESENTATIONPOINT DATAPOINT VERSION"
    Friend Const ccTagLicensedSave As String = "PRESENTATIONPOINT DATAPOINT LICENSEDSAVE"
    Friend Const ccTagEvaluationShape As String = "PRESENTATIONPOINT DATAPOINT EVALUATIONSHAPE"

    ''' <summary>
    ''' Presentation-wide options also have no group word; their setting words alone keep them apart
    ''' from each other and from the keys above.
    ''' </summary>
    Friend Const ccTagShowOpenDialog As String = "PRESENTATIONPOINT DATAPOINT SHOWOPENDIALOG"
    Friend Const ccTagRefreshOnSlideShowStart As String = "PRESENTATIONPOINT DATAPOINT REFRESHONSLIDESHOWSTART"
    Friend Const ccTagRefreshAfterOpening As String = "PRESENTATIONPOINT DATAPOINT REFRESHAFTEROPENING"
    Friend Const ccTagIntelligentRefreshing As String = "PRESENTATIONPOINT DATAPOINT INTELLIGENTREFRESHING"
    Friend Const ccTagUseDataCaching As String = "PRESENTATIONPOINT DATAPOINT USEDATACACHING"
    Friend Const ccTagShowErrorsAtSlideShowEnd As String = "PRESENTATIONPOINT DATAPOINT SHOWERRORSATSLIDESHOWEND"
    Friend Const ccTagRefreshLinkedObjects As String = "PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTS"
    ''' <summary>
    ''' The text of ccTagRefreshLinkedObjects is the leading part of this key, so a prefix match for
    ''' the former also hits this one; only an exact comparison keeps the two apart.
    ''' </summary>
    Friend Const ccTagRefreshLinkedObjectsInterval As String = "PRESENTATIONPOINT DATAPOINT REFRESHLINKEDOBJECTSINTERVAL"
    Friend Const ccTagBlankOnSave As String = "PRESENTATIONPOINT DATAPOINT BLANKONSAVE"
    Friend Const ccTagDataConnection As String = "PRESENTATIONPOINT DATAPOINT DATACONNECTION"
    ''' <summary>
    ''' The setting part of this key holds an inner space, so the key cannot be taken apart on
    ''' spaces into prefix and single setting word like most top-level keys.
    ''' </summary>
    Friend Const ccTagGeneratedPresentation As String = "PRESENTATIONPOINT DATAPOINT GENERATED PRESENTATION"
    ''' <summary>
    ''' Spelled SAVEASFILENAME with no space, unlike the SNAPSHOT SAVEAS keys below, so neither this
    ''' key nor FILENAMEPREFIX or FILENAMESUFFIXFIX is the leading text of another.
    ''' </summary>
    Friend Const ccTagSnapshotSaveAsFileName As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEASFILENAME"
    Friend Const ccTagRefreshOption As String = "PRESENTATIONPOINT DATAPOINT REFRESHOPTION"
    Friend Const ccTagPresentationVariable As String = "PRESENTATIONPOINT DATAPOINT PRESENTATIONVARIABLE"
    Friend Const ccTagAutoOpenVariables As String = "PRESENTATIONPOINT DATAPOINT AUTOOPENVARIABLES"

    ''' <summary>
    ''' These six snapshot keys share SNAPSHOT SAVEAS followed by a space, a leading text that
    ''' gathers exactly them and not ccTagSnapshotSaveAsFileName.
    ''' </summary>
    Friend Const ccTagSnapshotSaveAsColumnForFilename As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS COLUMNFORFILENAME"
    Friend Const ccTagSnapshotSaveAsTargetFolder As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS TARGETFOLDER"
    Friend Const ccTagSnapshotSaveAsFileFormat As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILEFORMAT"
    ''' <summary>
    ''' The stored text ends in CLEARDELETEFOLDER rather than the constant's name; lookups match on
    ''' the text, so changing it would leave entries written under the old text unread.
    ''' </summary>
    Friend Const ccTagSnapshotSaveAsClearTargetFolder As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS CLEARDELETEFOLDER"
    Friend Const ccTagSnapshotSaveAsFileNamePrefix As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMEPREFIX"
    ''' <summary>
    ''' The stored text here ends in FILENAMESUFFIXFIX; keep the literal as it is when renaming the
    ''' constant, for the same reason.
    ''' </summary>
    Friend Const ccTagSnapshotSaveAsFileNameSuffix As String = "PRESENTATIONPOINT DATAPOINT SNAPSHOT SAVEAS FILENAMESUFFIXFIX"

    ''' <summary>
    ''' Slide no-data keys have no SLIDE group word, while the scroll keys further down do; hide and
    ''' show each get a this-connection key and a connection-id key, and only hiding has an
    ''' all-connections key.
    ''' </summary>
    Friend Const ccTagSlideHideWhenNoDataAll As String = "PRESENTATIONPOINT DATAPOINT HIDEWHENNODATAALL"
    Friend Const ccTagSlideHideWhenNoDataThisConnection As String = "PRESENTATIONPOINT DATAPOINT HIDEWHENNODATATHISCONNECTION"
    Friend Const ccTagSlideHideWhenNoDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT HIDEWHENNODATACONNECTIONID"

    Friend Const ccTagSlideShowWhenNoDataThisConnection As String = "PRESENTATIONPOINT DATAPOINT SHOWWHENNODATATHISCONNECTION"
    Friend Const ccTagSlideShowWhenNoDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHOWWHENNODATACONNECTIONID"

    ''' <summary>
    ''' Differs from ccTagDataConnection only by SLIDE joined onto its setting word, so the two are
    ''' separate entries.
    ''' </summary>
    Friend Const ccTagSlideDataConnection As String = "PRESENTATIONPOINT DATAPOINT SLIDEDATACONNECTION"

    ''' <summary>
    ''' Scroll keys share SLIDE SCROLL after the common prefix; SCROLLGROUPBY is the leading text of
    ''' SCROLLGROUPBYCOLUMN, so these two also need exact comparison.
    ''' </summary>
    Friend Const ccTagSlideScrollEnabled As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLENABLED"
    Friend Const ccTagSlideScrollStep As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLSTEP"
    Friend Const ccTagSlideScrollAdvanceSlideOnMouseClick As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLADVANCESLIDEONMOUSECLICK"
    Friend Const ccTagSlideScrollAdvanceSlideAfter As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLADVANCESLIDEAFTER"
    Friend Const ccTagSlideScrollTime As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLTIME"
    Friend Const ccTagSlideScrollMasterScroll As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLMASTERSCROLL"
    Friend Const ccTagSlideScrollOverPages As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLOVERPAGES"
    Friend Const ccTagSlideScrollGroupBy As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLGROUPBY"
    Friend Const ccTagSlideScrollGroupByColumn As String = "PRESENTATIONPOINT DATAPOINT SLIDE SCROLLGROUPBYCOLUMN"

    ''' <summary>
    ''' Text-box keys share SHAPETEXT BOX, but the ticker, notification and voice keys further down
    ''' use SHAPETEXT alone, so a prefix test on SHAPETEXT BOX leaves those out.
    ''' </summary>
    Friend Const ccTagTextBoxDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXDATACONNECTIONID"
    Friend Const ccTagTextBoxColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXCOLUMN"
    Friend Const ccTagTextBoxRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXROWNUMBER"
    Friend Const ccTagTextBoxPrefixText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXPREFIXTEXT"
    Friend Const ccTagTextBoxSuffixText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXSUFFIXTEXT"
    Friend Const ccTagTextBoxEmptyText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXEMPTYTEXT"
    Friend Const ccTagTextBoxNoRowText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXNOROWTEXT"
    ''' <summary>
    ''' BOXALTERNATE is the leading text of BOXALTERNATEINTERVAL on the next line.
    ''' </summary>
    Friend Const ccTagTextBoxAlternate As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATE"
    Friend Const ccTagTextBoxAlternateInterval As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXALTERNATEINTERVAL"
    Friend Const ccTagTextBoxLimitTextLength As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITTEXTLENGTH"
    ''' <summary>
    ''' The stored text reads LIMITEXT, not the constant's spelling; the key only has to equal
    ''' itself wherever it is read or written, so keep the literal.
    ''' </summary>
    Friend Const ccTagTextBoxLimittextMaximumLength As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXLIMITEXTMAXIMUMLENGTH"
    Friend Const ccTagTextBoxAutoAdjustFontSize As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXAUTOADJUSTFONTSIZE"
    ''' <summary>
    ''' The four dynamic font size keys drop that part of their constant names and are stored as
    ''' BOXMINIMUMCHARACTERS, BOXMAXIMUMCHARACTERS, BOXMINIMUMFONT and BOXMAXIMUMFONT.
    ''' </summary>
    Friend Const ccTagTextBoxDynamicFontSizeMinimumCharacters As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMCHARACTERS"
    Friend Const ccTagTextBoxDynamicFontSizeMaximumCharacters As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMCHARACTERS"
    Friend Const ccTagTextBoxDynamicFontSizeMinimumFont As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMINIMUMFONT"
    Friend Const ccTagTextBoxDynamicFontSizeMaximumFont As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT BOXMAXIMUMFONT"

    ''' <summary>
    ''' Ticker keys use the group word SHAPETEXT without BOX.
    ''' </summary>
    Friend Const ccTagTextBoxIsTicker As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT ISTICKER"
    Friend Const ccTagTextBoxTickerDuration As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDURATION"
    Friend Const ccTagTextBoxTickerDirection As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERDIRECTION"
    Friend Const ccTagTextBoxTickerRepeatText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERREPEATTEXT"
    Friend Const ccTagTextBoxTickerInitialLeft As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT TICKERINITIALLEFT"

    ''' <summary>
    ''' Notification and voice keys likewise use SHAPETEXT without BOX.
    ''' </summary>
    Friend Const ccTagTextBoxPlayNotification As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT PLAYNOTIFICATION"
    Friend Const ccTagTextBoxNotificationSound As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT NOTIFICATIONSOUND"
    Friend Const ccTagTextBoxUseTextToSpeech As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT USETEXTTOSPEECH"
    Friend Const ccTagTextBoxUseVoiceQueueNumbers As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT USEVOICEQUEUENUMBERS"
    Friend Const ccTagTextBoxVoiceText As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICETEXT"
    Friend Const ccTagTextBoxVoiceName As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICENAME"
    ''' <summary>
    ''' The stored setting word is VOICEPLAYVALUE, which differs from the constant name.
    ''' </summary>
    Friend Const ccTagTextBoxVoiceSayValue As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPLAYVALUE"
    Friend Const ccTagTextBoxVoicePrefix As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICEPREFIX"
    Friend Const ccTagTextBoxVoiceSuffix As String = "PRESENTATIONPOINT DATAPOINT SHAPETEXT VOICESUFFIX"

    ''' <summary>
    ''' FORMAT and RULE sit under the general SHAPE group word rather than a word for one kind of
    ''' shape, as does CELLFORMAT further down.
    ''' </summary>
    Friend Const ccTagFormatting As String = "PRESENTATIONPOINT DATAPOINT SHAPE FORMAT"
    Friend Const ccTagRule As String = "PRESENTATIONPOINT DATAPOINT SHAPE RULE"

    ''' <summary>
    ''' The clock and web-image groups have no DATACONNECTIONID key, unlike the text, image, chart,
    ''' graph, table, object, meter, pointer, audio and video groups.
    ''' </summary>
    Friend Const ccTagShapeClockFormatCode As String = "PRESENTATIONPOINT DATAPOINT SHAPECLOCK FORMATCODE"
    Friend Const ccTagShapeClockCustomFormat As String = "PRESENTATIONPOINT DATAPOINT SHAPECLOCK CUSTOMFORMAT"
    Friend Const ccTagShapeClockConvertToTimeZone As String = "PRESENTATIONPOINT DATAPOINT SHAPECLOCK CONVERTTOTIMEZONE"
    Friend Const ccTagShapeClockTimeZone As String = "PRESENTATIONPOINT DATAPOINT SHAPECLOCK TIMEZONE"

    ''' <summary>
    ''' Image, object, audio and video keys follow one pattern: connection id, column, row number,
    ''' and COLUMNCONTAINS with its FOLDER and EXTENSION variants.
    ''' </summary>
    Friend Const ccTagImageDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE DATACONNECTIONID"
    Friend Const ccTagImageColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMN"
    Friend Const ccTagImageRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE ROWNUMBER"
    ''' <summary>
    ''' COLUMN is the leading text of COLUMNCONTAINS, which in turn leads COLUMNCONTAINSFOLDER and
    ''' COLUMNCONTAINSEXTENSION; for example, a StartsWith test on the image COLUMN key would also
    ''' match all three of those keys.
    ''' </summary>
    Friend Const ccTagImageColumnContains As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINS"
    Friend Const ccTagImageColumnContainsFolder As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSFOLDER"
    Friend Const ccTagImageColumnContainsExtension As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE COLUMNCONTAINSEXTENSION"
    Friend Const ccTagImageResizeAfterUpdate As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE RESIZEAFTERUPDATE"
    ''' <summary>
    ''' Reuses the setting words PLAYNOTIFICATION and NOTIFICATIONSOUND of the text group; only the
    ''' group word SHAPEIMAGE tells them apart.
    ''' </summary>
    Friend Const ccTagImagePlayNotification As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE PLAYNOTIFICATION"
    Friend Const ccTagImageNotificationSound As String = "PRESENTATIONPOINT DATAPOINT SHAPEIMAGE NOTIFICATIONSOUND"

    ''' <summary>
    ''' Twelve web-image keys, none of which names a data connection, column or row.
    ''' </summary>
    Friend Const ccTagWebsiteImageURL As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE URL"
    Friend Const ccTagWebsiteImagePictureFilename As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE PICTUREFILENAME"
    Friend Const ccTagWebsiteImageFullSize As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE FULLSIZE"
    Friend Const ccTagWebsiteImageWidth As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE WIDTH"
    Friend Const ccTagWebsiteImageHeight As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE HEIGHT"
    Friend Const ccTagWebsiteImageTimeOut As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE TIMEOUT"
    Friend Const ccTagWebsiteImageDelay As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE DELAY"
    Friend Const ccTagWebsiteImageEnableActiveX As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEACTIVEX"
    Friend Const ccTagWebsiteImageEnableScripts As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLESCRIPTS"
    Friend Const ccTagWebsiteImageEnableJava As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE ENABLEJAVA"
    Friend Const ccTagWebsiteImageRefreshContinuously As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHCONTINUOUSLY"
    Friend Const ccTagWebsiteImageRefreshRate As String = "PRESENTATIONPOINT DATAPOINT SHAPEWEBIMAGE REFRESHRATE"

    ''' <summary>
    ''' Chart, graph and table keys share COPYCOLUMNNAMES, STARTFILLINGROWSAT,
    ''' STARTFILLINGCOLUMNSAT, ADJUSTNUMBEROFROWS and ADJUSTNUMBEROFCOLUMNS, told apart only by the
    ''' group word; COPYCOLUMNNAMES omits the InFirstRow part of the constant names.
    ''' </summary>
    Friend Const ccTagChartDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART DATACONNECTIONID"
    Friend Const ccTagChartCopyColumnNamesInFirstRow As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART COPYCOLUMNNAMES"
    Friend Const ccTagChartStartFillingRowsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGROWSAT"
    Friend Const ccTagChartStartFillingColumnsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART STARTFILLINGCOLUMNSAT"
    Friend Const ccTagChartAdjustNumberOfRows As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFROWS"
    Friend Const ccTagChartAdjustNumberOfColumns As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART ADJUSTNUMBEROFCOLUMNS"
    Friend Const ccTagChartSwitchRowsColumns As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART SWITCHROWSCOLUMNS"
    ''' <summary>
    ''' The last two chart keys have no graph counterpart; the graph group ends at
    ''' SWITCHROWSCOLUMNS.
    ''' </summary>
    Friend Const ccTagChartActivateDataSheetWhenUpdating As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART ACTIVATEDATASHEETWHENUPDATING"
    Friend Const ccTagChartManualDataSelection As String = "PRESENTATIONPOINT DATAPOINT SHAPECHART MANUALDATASELECTION"

    Friend Const ccTagGraphDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH DATACONNECTIONID"
    Friend Const ccTagGraphCopyColumnNamesInFirstRow As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH COPYCOLUMNNAMES"
    Friend Const ccTagGraphStartFillingRowsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGROWSAT"
    Friend Const ccTagGraphStartFillingColumnsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH STARTFILLINGCOLUMNSAT"
    Friend Const ccTagGraphAdjustNumberOfRows As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFROWS"
    Friend Const ccTagGraphAdjustNumberOfColumns As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH ADJUSTNUMBEROFCOLUMNS"
    Friend Const ccTagGraphSwitchRowsColumns As String = "PRESENTATIONPOINT DATAPOINT SHAPEGRAPH SWITCHROWSCOLUMNS"

    ''' <summary>
    ''' Table keys have no SWITCHROWSCOLUMNS entry but add the row and column selection settings
    ''' below.
    ''' </summary>
    Friend Const ccTagTableDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE DATACONNECTIONID"
    Friend Const ccTagTableCopyColumnNamesInFirstRow As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE COPYCOLUMNNAMES"
    Friend Const ccTagTableStartFillingRowsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGROWSAT"
    Friend Const ccTagTableStartFillingColumnsAt As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE STARTFILLINGCOLUMNSAT"
    Friend Const ccTagTableAdjustNumberOfRows As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFROWS"
    Friend Const ccTagTableAdjustNumberOfColumns As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE ADJUSTNUMBEROFCOLUMNS"
    ''' <summary>
    ''' SPECIALROWSELECTION goes with a start position and a number of rows; SPECIALCOLUMNSELECTION
    ''' goes with a single COLUMNSELECTION key.
    ''' </summary>
    Friend Const ccTagTableSpecialRowSelection As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALROWSELECTION"
    Friend Const ccTagTableRowSelectionStartPosition As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONSTARTPOSITION"
    Friend Const ccTagTableRowSelectionNumberOfRows As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE ROWSELECTIONNUMBEROFROWS"
    Friend Const ccTagTableSpecialColumnSelection As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE SPECIALCOLUMNSELECTION"
    Friend Const ccTagTableColumnSelection As String = "PRESENTATIONPOINT DATAPOINT SHAPETABLE COLUMNSELECTION"

    ''' <summary>
    ''' Placed under the general SHAPE group word, not SHAPETABLE.
    ''' </summary>
    Friend Const ccTagCellFormat As String = "PRESENTATIONPOINT DATAPOINT SHAPE CELLFORMAT"

    ''' <summary>
    ''' Object keys are only the six pattern keys, with no value or notification keys.
    ''' </summary>
    Friend Const ccTagObjectDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT DATACONNECTIONID"
    Friend Const ccTagObjectColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMN"
    Friend Const ccTagObjectRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT ROWNUMBER"
    Friend Const ccTagObjectColumnContains As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINS"
    Friend Const ccTagObjectColumnContainsFolder As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSFOLDER"
    Friend Const ccTagObjectColumnContainsExtension As String = "PRESENTATIONPOINT DATAPOINT SHAPEOBJECT COLUMNCONTAINSEXTENSION"

    ''' <summary>
    ''' Meter keys start with connection, column and row, then overall minimum and maximum value,
    ''' set-property, multiplier and caption, followed by separate width, height and rotation
    ''' blocks.
    ''' </summary>
    Friend Const ccTagMeterDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER DATACONNECTIONID"
    Friend Const ccTagMeterColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER COLUMN"
    Friend Const ccTagMeterRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER ROWNUMBER"
    Friend Const ccTagMeterMinimumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER MINIMUMVALUE"
    Friend Const ccTagMeterMaximumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER MAXIMUMVALUE"
    Friend Const ccTagMeterSetProperty As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER SETPROPERTY"
    Friend Const ccTagMeterMultiplier As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER MULTIPLIER"
    Friend Const ccTagMeterSetCaption As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER SETCAPTION"
    ''' <summary>
    ''' The width and height blocks each have minimum value, maximum value, maximum size and
    ''' set-caption keys.
    ''' </summary>
    Friend Const ccTagMeterWidthMinimumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMINIMUMVALUE"
    Friend Const ccTagMeterWidthMaximumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMVALUE"
    Friend Const ccTagMeterWidthMaximumSize As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHMAXIMUMSIZE"
    Friend Const ccTagMeterWidthSetCaption As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER WIDTHSETCAPTION"
    Friend Const ccTagMeterHeightMinimumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMINIMUMVALUE"
    Friend Const ccTagMeterHeightMaximumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMVALUE"
    Friend Const ccTagMeterHeightMaximumSize As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTMAXIMUMSIZE"
    Friend Const ccTagMeterHeightSetCaption As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER HEIGHTSETCAPTION"
    ''' <summary>
    ''' The rotation block keeps the minimum and maximum value keys but has minimum and maximum
    ''' rotation in place of size and caption.
    ''' </summary>
    Friend Const ccTagMeterRotationMinimumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMVALUE"
    Friend Const ccTagMeterRotationMaximumValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMVALUE"
    Friend Const ccTagMeterRotationMinimumRotation As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMINIMUMROTATION"
    Friend Const ccTagMeterRotationMaximumRotation As String = "PRESENTATIONPOINT DATAPOINT SHAPEMETER ROTATIONMAXIMUMROTATION"

    ''' <summary>
    ''' Pointer keys name two columns, X and Y, each with its own scale, plus rotation, font color,
    ''' fill color and caption.
    ''' </summary>
    Friend Const ccTagPointerDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER DATACONNECTIONID"
    Friend Const ccTagPointerColumnX As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNX"
    Friend Const ccTagPointerColumnY As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER COLUMNY"
    Friend Const ccTagPointerRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROWNUMBER"
    Friend Const ccTagPointerScaleX As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEX"
    Friend Const ccTagPointerScaleY As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER SCALEY"
    Friend Const ccTagPointerRotation As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER ROTATION"
    Friend Const ccTagPointerFontColor As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FONTCOLOR"
    Friend Const ccTagPointerFillColor As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER FILLCOLOR"
    Friend Const ccTagPointerCaption As String = "PRESENTATIONPOINT DATAPOINT SHAPEPOINTER CAPTION"

    ''' <summary>
    ''' Audio keys repeat the image pattern and add a VALUE key.
    ''' </summary>
    Friend Const ccTagAudioDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO DATACONNECTIONID"
    Friend Const ccTagAudioColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMN"
    Friend Const ccTagAudioRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO ROWNUMBER"
    Friend Const ccTagAudioColumnContains As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINS"
    Friend Const ccTagAudioColumnContainsFolder As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSFOLDER"
    Friend Const ccTagAudioColumnContainsExtension As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO COLUMNCONTAINSEXTENSION"
    Friend Const ccTagAudioValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEAUDIO VALUE"

    ''' <summary>
    ''' The video keys match the audio keys word for word, with SHAPEVIDEO in place of SHAPEAUDIO,
    ''' so only the group word separates the two sets.
    ''' </summary>
    Friend Const ccTagVideoDataConnectionID As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO DATACONNECTIONID"
    Friend Const ccTagVideoColumn As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMN"
    Friend Const ccTagVideoRowNumber As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO ROWNUMBER"
    Friend Const ccTagVideoColumnContains As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINS"
    Friend Const ccTagVideoColumnContainsFolder As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSFOLDER"
    Friend Const ccTagVideoColumnContainsExtension As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO COLUMNCONTAINSEXTENSION"
    Friend Const ccTagVideoValue As String = "PRESENTATIONPOINT DATAPOINT SHAPEVIDEO VALUE"

End Module
