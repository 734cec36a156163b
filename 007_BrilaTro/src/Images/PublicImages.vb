Imports ElriZa.Services.Utils

Namespace Images

    ''' <summary>
    ''' Every themed property follows one pattern. It tests UseDarkMode at the moment of the call
    ''' and returns the resource whose name ends in _Dark, or otherwise the same name without that
    ''' suffix. Properties with no themed version return one resource whatever the flag holds.
    ''' </summary>
    Public Module PublicImages

        ''' <summary>
        ''' The theme is read only by this initialiser, before any getter in this module runs. A
        ''' theme change while the add-in is running is not picked up unless something assigns this
        ''' property. Assigning it changes only what later getter calls return. A control that was
        ''' already given a Bitmap keeps the one it got, so a caller that wants the new theme must
        ''' read the property again.
        ''' </summary>
        Public Property UseDarkMode As Boolean = ThemeWatcher.GetIsDarkMode()

        ''' <summary>
        ''' Both resources of a pair must exist under these exact names. My.Resources members are
        ''' generated, strongly typed properties, so a renamed or removed image fails the build at
        ''' this line rather than at run time.
        ''' </summary>
        Public ReadOnly Property Image_Paste As Bitmap
            Get
                ' The flag is tested again on every read, and nothing in this module caches the
                ' result. Two reads of this property on either side of an assignment to
                ' UseDarkMode therefore return different resources. If the flag is True the first
                ' read gives Paste_16_Dark, and after it is set to False the next read gives
                ' Paste_16.
                If UseDarkMode Then
                    Return My.Resources.Paste_16_Dark
                Else
                    Return My.Resources.Paste_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' The name has no size word, but the property reads a _16 pair, as Image_Paste does. A
        ''' property name without Small or Large does not tell you the size, so check the resource
        ''' before using the image where a _32 image is expected.
        ''' </summary>
        Public ReadOnly Property Image_ApplyContainer As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ApplyContainer_16_Dark
                Else
                    Return My.Resources.ApplyContainer_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' There is no dark version, so the same image is returned in both themes. Unthemed
        ''' resources are named after the property itself (Image_Ask here), unlike the themed ones,
        ''' whose names follow the image.
        ''' </summary>
        Public ReadOnly Property Image_Ask As Bitmap
            Get
                Return My.Resources.Image_Ask
            End Get
        End Property

        ''' <summary>
        ''' The property says Attach but the resource says Attachment_16. A search of the resources
        ''' for the property's own word will not find the image it returns.
        ''' </summary>
        Public ReadOnly Property Image_Attach As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Attachment_16_Dark
                Else
                    Return My.Resources.Attachment_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Only the _Dark suffix separates the two branches, and both read the _16 size. A new dark
        ''' image for this pair must be added as CC_16_Dark, or the generated member this line names
        ''' will not exist.
        ''' </summary>
        Public ReadOnly Property Image_CC As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.CC_16_Dark
                Else
                    Return My.Resources.CC_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Like Image_Ask, this getter ignores UseDarkMode. There is only one resource behind it,
        ''' so any edit to that image shows in both themes.
        ''' </summary>
        Public ReadOnly Property Image_Comment As Bitmap
            Get
                Return My.Resources.Image_Comment
            End Get
        End Property

        ''' <summary>
        ''' The resource carries an extra leading word (MatterContacts) that the property drops. It
        ''' reads the _32 size, while Image_Content just below reads _16, so these two are not a
        ''' size-matched set.
        ''' </summary>
        Public ReadOnly Property Image_Contacts As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.MatterContacts_32_Dark
                Else
                    Return My.Resources.MatterContacts_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Content_16 is themed here, but the two SendAs properties that follow are unthemed and
        ''' read their own resources. Editing the Content_16 pair changes only this property.
        ''' </summary>
        Public ReadOnly Property Image_Content As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Content_16_Dark
                Else
                    Return My.Resources.Content_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns Image_SendAs_Content whatever the flag holds. It shares no resource with
        ''' Image_Content, so the two images can differ even though their names overlap.
        ''' </summary>
        Public ReadOnly Property Image_SendAs_Content As Bitmap
            Get
                Return My.Resources.Image_SendAs_Content
            End Get
        End Property

        ''' <summary>
        ''' Unthemed, like its SendAs neighbour. Both SendAs properties read resources named after
        ''' themselves, so renaming either property also needs the resource renamed to keep the
        ''' naming rule for unthemed images.
        ''' </summary>
        Public ReadOnly Property Image_SendAs_Body As Bitmap
            Get
                Return My.Resources.Image_SendAs_Body
            End Get
        End Property

        Public ReadOnly Property Image_ConvertFieldToText As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ConvertFieldToText_32_Dark
                Else
                    Return My.Resources.ConvertFieldToText_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Properties named Small read the _16 resource and their plain or Large counterparts read
        ''' the _32 one. For example, ConvertFieldToText_16 here against ConvertFieldToText_32
        ''' above. Keep that pairing when adding a size variant.
        ''' </summary>
        Public ReadOnly Property Image_ConvertFieldToText_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ConvertFieldToText_16_Dark
                Else
                    Return My.Resources.ConvertFieldToText_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_Delete reads the _32 pair and Image_Delete_Small reads the _16 pair, which keeps
        ''' the Small and plain pairing. Image_DeleteField further down reads its own DeleteField_32
        ''' pair and is not a size variant of this one.
        ''' </summary>
        Public ReadOnly Property Image_Delete As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Delete_32_Dark
                Else
                    Return My.Resources.Delete_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_SaveAs_Small has no plain or Large counterpart in this module, so SaveAs_16 is the
        ''' only size of this image that can be reached through it.
        ''' </summary>
        Public ReadOnly Property Image_SaveAs_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveAs_16_Dark
                Else
                    Return My.Resources.SaveAs_16
                End If
            End Get
        End Property

        Public ReadOnly Property Image_Delete_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Delete_16_Dark
                Else
                    Return My.Resources.Delete_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' DueDate reads a _32 pair with no _16 counterpart here. A caller that needs a smaller
        ''' due-date image has no property to use yet.
        ''' </summary>
        Public ReadOnly Property Image_DueDate As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.DueDate_32_Dark
                Else
                    Return My.Resources.DueDate_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_Edit As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Edit_32_Dark
                Else
                    Return My.Resources.Edit_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The name has no size word, but the property reads Email_16. This is another case where
        ''' an unsuffixed property is the small size.
        ''' </summary>
        Public ReadOnly Property Image_Email As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Email_16_Dark
                Else
                    Return My.Resources.Email_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the Enc_16 pair. The name is used exactly as it stands in both the property and
        ''' the resource.
        ''' </summary>
        Public ReadOnly Property Image_Enc As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Enc_16_Dark
                Else
                    Return My.Resources.Enc_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unthemed. The resource shares the property's name, so in both themes the image is
        ''' My.Resources.Image_Exclamation.
        ''' </summary>
        Public ReadOnly Property Image_Exclamation As Bitmap
            Get
                Return My.Resources.Image_Exclamation
            End Get
        End Property

        ''' <summary>
        ''' Unthemed, while Image_RunFillins further down is themed. Two properties about fill-ins
        ''' can therefore react differently when UseDarkMode changes.
        ''' </summary>
        Public ReadOnly Property Image_Fillin As Bitmap
            Get
                Return My.Resources.Image_Fillin
            End Get
        End Property

        ''' <summary>
        ''' Image_First, Image_Previous, Image_Next and Image_Last each read a _32 pair the same
        ''' way. A caller that shows them together gets one theme across all four only if
        ''' UseDarkMode does not change between its four reads.
        ''' </summary>
        Public ReadOnly Property Image_First As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.First_32_Dark
                Else
                    Return My.Resources.First_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource name is plural (FormatFields_16) while the property is singular. Match the
        ''' resource's spelling when adding the dark or light image.
        ''' </summary>
        Public ReadOnly Property Image_FormatField As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.FormatFields_16_Dark
                Else
                    Return My.Resources.FormatFields_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unthemed, with a resource named after the property. Adding a dark variant would mean
        ''' giving this getter the If UseDarkMode branch and a resource pair named in the usual way.
        ''' </summary>
        Public ReadOnly Property Image_IfThenElse As Bitmap
            Get
                Return My.Resources.Image_IfThenElse
            End Get
        End Property

        ''' <summary>
        ''' Reads the InsertField_32 pair. Other insert properties here read _16, such as
        ''' Image_InsertLegacyFields, so the Insert prefix says nothing about size.
        ''' </summary>
        Public ReadOnly Property Image_InsertField As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertField_32_Dark
                Else
                    Return My.Resources.InsertField_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The last of the four navigation getters. It has the same _32 size as Image_First, so the
        ''' set stays size-matched.
        ''' </summary>
        Public ReadOnly Property Image_Last As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Last_32_Dark
                Else
                    Return My.Resources.Last_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_LEAPSearch As Bitmap
            Get
                Return My.Resources.Image_LEAPSearch
            End Get
        End Property

        ''' <summary>
        ''' Image_Lock, Image_Log and Image_Password further down all ignore the flag, and none of
        ''' them has a _Dark resource to switch to.
        ''' </summary>
        Public ReadOnly Property Image_Lock As Bitmap
            Get
                Return My.Resources.Image_Lock
            End Get
        End Property

        Public ReadOnly Property Image_Log As Bitmap
            Get
                Return My.Resources.Image_Log
            End Get
        End Property

        ''' <summary>
        ''' This pair has no number in its resource names, unlike most themed pairs here.
        ''' </summary>
        Public ReadOnly Property Image_Matter As Bitmap
            Get
                ' Because this pair has no size number, the dark name is formed by adding _Dark
                ' straight to the base name, giving MatterFolder_Dark.
                If UseDarkMode Then
                    Return My.Resources.MatterFolder_Dark
                Else
                    Return My.Resources.MatterFolder
                End If
            End Get
        End Property

        ''' <summary>
        ''' Navigation getter with a _32 pair. It behaves exactly like its three siblings.
        ''' </summary>
        Public ReadOnly Property Image_Next As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Next_32_Dark
                Else
                    Return My.Resources.Next_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unthemed. Both themes return the one Image_Password resource.
        ''' </summary>
        Public ReadOnly Property Image_Password As Bitmap
            Get
                Return My.Resources.Image_Password
            End Get
        End Property

        Public ReadOnly Property Image_Previous As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Previous_32_Dark
                Else
                    Return My.Resources.Previous_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Print reads a _16 pair although the name has no Small suffix. Image_PDF further down is
        ''' _16 as well.
        ''' </summary>
        Public ReadOnly Property Image_Print As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Print_16_Dark
                Else
                    Return My.Resources.Print_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unthemed, while Image_FieldProperties and Image_TableFieldProperties near the end are
        ''' themed _16 pairs. These three are separate resources despite the shared word.
        ''' </summary>
        Public ReadOnly Property Image_Properties As Bitmap
            Get
                Return My.Resources.Image_Properties
            End Get
        End Property

        ''' <summary>
        ''' Rename_16 is a different resource from RenameSaveClose_32, which Image_RenameSaveClose
        ''' reads. Changing one does not change the other.
        ''' </summary>
        Public ReadOnly Property Image_Rename As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Rename_16_Dark
                Else
                    Return My.Resources.Rename_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Small is joined with no underscore here, unlike Image_Delete_Small. The resource is
        ''' named Replace and not ReplaceReferences. The matching large size is
        ''' Image_ReplaceReferencesLarge, which reads Replace_32.
        ''' </summary>
        Public ReadOnly Property Image_ReplaceReferencesSmall As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Replace_16_Dark
                Else
                    Return My.Resources.Replace_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Themed _16 pair, even though Image_Fillin above returns one unthemed image.
        ''' </summary>
        Public ReadOnly Property Image_RunFillins As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.RunFillins_16_Dark
                Else
                    Return My.Resources.RunFillins_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_Save reads Save_32, Image_SaveDisk reads Disk_16 and Image_SaveClose reads
        ''' SaveClose_32. These three save images are unrelated resources, not sizes of one image.
        ''' </summary>
        Public ReadOnly Property Image_Save As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Save_32_Dark
                Else
                    Return My.Resources.Save_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads SaveClose_32. Image_RenameSaveClose and Image_SaveDraftClose each read a different
        ''' _32 pair.
        ''' </summary>
        Public ReadOnly Property Image_SaveClose As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveClose_32_Dark
                Else
                    Return My.Resources.SaveClose_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_RenameSaveClose As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.RenameSaveClose_32_Dark
                Else
                    Return My.Resources.RenameSaveClose_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Unthemed. The one Image_Search resource is returned in both themes.
        ''' </summary>
        Public ReadOnly Property Image_Search As Bitmap
            Get
                Return My.Resources.Image_Search
            End Get
        End Property

        ''' <summary>
        ''' Unthemed, and its resource is named after the property, as with Image_Search above.
        ''' </summary>
        Public ReadOnly Property Image_Spell As Bitmap
            Get
                Return My.Resources.Image_Spell
            End Get
        End Property

        ''' <summary>
        ''' The small size uses _Small with an underscore, while its large partner
        ''' Image_ToggleFieldsLarge joins Large with no underscore. Search for both spellings when
        ''' renaming.
        ''' </summary>
        Public ReadOnly Property Image_ToggleFields_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ToggleFields_16_Dark
                Else
                    Return My.Resources.ToggleFields_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_Update_Small reads Update_16, this property reads Update_32, and
        ''' Image_Update_Large reads Update_32_1. Large does not map to a bigger size number here,
        ''' because both of the larger getters carry _32.
        ''' </summary>
        Public ReadOnly Property Image_Update As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Update_32_Dark
                Else
                    Return My.Resources.Update_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_Update and this property read different resources, Update_32 and Update_32_1. Each
        ''' has its own dark counterpart, so a change to one pair does not reach the other.
        ''' </summary>
        Public ReadOnly Property Image_Update_Large As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Update_32_1_Dark
                Else
                    Return My.Resources.Update_32_1
                End If
            End Get
        End Property

        ''' <summary>
        ''' The _16 member of the Update set. It follows the Small rule, reading the _16 resource.
        ''' </summary>
        Public ReadOnly Property Image_Update_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Update_16_Dark
                Else
                    Return My.Resources.Update_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads SaveCopy_16. Like Image_SaveNew next to it, it is small even though its name has
        ''' no Small suffix.
        ''' </summary>
        Public ReadOnly Property Image_SaveCopy As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveCopy_16_Dark
                Else
                    Return My.Resources.SaveCopy_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the SaveNew_16 pair, so its size matches Image_SaveCopy.
        ''' </summary>
        Public ReadOnly Property Image_SaveNew As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveNew_16_Dark
                Else
                    Return My.Resources.SaveNew_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Feedback has only a _32 pair in this module.
        ''' </summary>
        Public ReadOnly Property Image_Feedback As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Feedback_32_Dark
                Else
                    Return My.Resources.Feedback_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the PDF_16 pair. The upper-case letters match the resource name exactly.
        ''' </summary>
        Public ReadOnly Property Image_PDF As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.PDF_16_Dark
                Else
                    Return My.Resources.PDF_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' DeleteField_32 is its own pair, separate from Delete_32 and Delete_16.
        ''' </summary>
        Public ReadOnly Property Image_DeleteField As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.DeleteField_32_Dark
                Else
                    Return My.Resources.DeleteField_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource name does not follow the property name. A new time entry shows the
        ''' TimeClose image, while Image_AddTimeEntry further down reads AddTimeEntry_32. Check the
        ''' resource, not the property name, before reusing one for the other.
        ''' </summary>
        Public ReadOnly Property Image_NewTimeEntry As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.TimeClose_32_Dark
                Else
                    Return My.Resources.TimeClose_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Link_16 is not the image behind Image_InsertDocument_Link, which reads
        ''' ShareDocumentTeams instead. The word Link in a property name does not point to this
        ''' resource.
        ''' </summary>
        Public ReadOnly Property Image_Link As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Link_16_Dark
                Else
                    Return My.Resources.Link_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' TimeSend_32 is separate from TimeClose_32 and AddTimeEntry_32, which the other
        ''' time-entry getters read.
        ''' </summary>
        Public ReadOnly Property Image_TimeSend As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.TimeSend_32_Dark
                Else
                    Return My.Resources.TimeSend_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The words are swapped between the property (SaveDraftClose) and the resource
        ''' (DraftSaveClose).
        ''' </summary>
        Public ReadOnly Property Image_SaveDraftClose As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.DraftSaveClose_32_Dark
                Else
                    Return My.Resources.DraftSaveClose_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource for adding a table is InsertTable_32, and editing uses TableEditor_32.
        ''' Neither is named after its property.
        ''' </summary>
        Public ReadOnly Property Image_TableAdd As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertTable_32_Dark
                Else
                    Return My.Resources.InsertTable_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' TableEditor_32 is the resource for editing a table, and it has the word order reversed
        ''' compared with InsertTable_32 for adding one.
        ''' </summary>
        Public ReadOnly Property Image_TableEdit As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.TableEditor_32_Dark
                Else
                    Return My.Resources.TableEditor_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource adds the word Insert, giving InsertRapidPay_32, which the property name
        ''' leaves out.
        ''' </summary>
        Public ReadOnly Property Image_RapidPay As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertRapidPay_32_Dark
                Else
                    Return My.Resources.InsertRapidPay_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The property says LEAP, but the resource is SaveToMatter. Image_SaveToLEAPSmall below
        ''' reads the _16 member of the same pair.
        ''' </summary>
        Public ReadOnly Property Image_SaveToLEAP As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveToMatter_32_Dark
                Else
                    Return My.Resources.SaveToMatter_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_SaveToLEAPSmall As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SaveToMatter_16_Dark
                Else
                    Return My.Resources.SaveToMatter_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource is BringToFront_32. It has no prefix, while the property name has one.
        ''' </summary>
        Public ReadOnly Property Image_LEAPBringToFront As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.BringToFront_32_Dark
                Else
                    Return My.Resources.BringToFront_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Image_ShareDocument reads InsertFile_32. The Share_Document_32 resource belongs to
        ''' Image_ObvoLioShareScreen below, so the two names cross over.
        ''' </summary>
        Public ReadOnly Property Image_ShareDocument As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertFile_32_Dark
                Else
                    Return My.Resources.InsertFile_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_ObvoLioShareScreen As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Share_Document_32_Dark
                Else
                    Return My.Resources.Share_Document_32
                End If
            End Get
        End Property

        Public ReadOnly Property Image_AddTimeEntry As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.AddTimeEntry_32_Dark
                Else
                    Return My.Resources.AddTimeEntry_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The property says Add but the resource says New, giving NewVideoAppointment_32. This
        ''' differs from Image_AddTimeEntry, whose resource keeps Add.
        ''' </summary>
        Public ReadOnly Property Image_AddVideoAppointment As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.NewVideoAppointment_32_Dark
                Else
                    Return My.Resources.NewVideoAppointment_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Like Image_Ask, this has no dark version and returns the resource named after the
        ''' property.
        ''' </summary>
        Public ReadOnly Property Image_SaveToValdalor As Bitmap
            Get
                Return My.Resources.Image_SaveToValdalor
            End Get
        End Property

        ''' <summary>
        ''' Reads a _32 pair. No small cancel image is exposed here.
        ''' </summary>
        Public ReadOnly Property Image_Cancel As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Cancel_32_Dark
                Else
                    Return My.Resources.Cancel_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource is Disk_16, not anything named Save. Image_Save reads the unrelated Save_32
        ''' pair.
        ''' </summary>
        Public ReadOnly Property Image_SaveDisk As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Disk_16_Dark
                Else
                    Return My.Resources.Disk_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads a _16 pair named exactly like the property without its Image_ prefix.
        ''' </summary>
        Public ReadOnly Property Image_ToggleESignature As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ToggleESignature_16_Dark
                Else
                    Return My.Resources.ToggleESignature_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the CheckFields_16 pair. Its plural matches the property name, unlike
        ''' Image_FormatField.
        ''' </summary>
        Public ReadOnly Property Image_CheckFields As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.CheckFields_16_Dark
                Else
                    Return My.Resources.CheckFields_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Inserting a clause shows the ClauseLibrary image.
        ''' </summary>
        Public ReadOnly Property Image_InsertClause As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ClauseLibrary_16_Dark
                Else
                    Return My.Resources.ClauseLibrary_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' This getter has _Small but no plain or Large counterpart in this module, so
        ''' InsertMergeFields_16 is the only size exposed.
        ''' </summary>
        Public ReadOnly Property Image_InsertMergeFields_Small As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertMergeFields_16_Dark
                Else
                    Return My.Resources.InsertMergeFields_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Here the plain name reads _16 and the Large property reads _32. This is the reverse of
        ''' ConvertFieldToText, where the plain name is the _32 one. Check each pair before assuming
        ''' which size an unsuffixed property returns.
        ''' </summary>
        Public ReadOnly Property Image_InsertLegacyFields As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertLegacyFields_16_Dark
                Else
                    Return My.Resources.InsertLegacyFields_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads the _32 member of the InsertLegacyFields set. Large is joined with no underscore,
        ''' like Image_ToggleFieldsLarge.
        ''' </summary>
        Public ReadOnly Property Image_InsertLegacyFieldsLarge As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.InsertLegacyFields_32_Dark
                Else
                    Return My.Resources.InsertLegacyFields_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads Replace_32, the large partner of Image_ReplaceReferencesSmall.
        ''' </summary>
        Public ReadOnly Property Image_ReplaceReferencesLarge As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Replace_32_Dark
                Else
                    Return My.Resources.Replace_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The large partner of Image_ToggleFields_Small. Both read the ToggleFields resources and
        ''' differ only in _16 and _32.
        ''' </summary>
        Public ReadOnly Property Image_ToggleFieldsLarge As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ToggleFields_32_Dark
                Else
                    Return My.Resources.ToggleFields_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource name carries an extra _2 before the size. The dark version keeps it, as in
        ''' SelectAttendee_2_32_Dark.
        ''' </summary>
        Public ReadOnly Property Image_SelectAttendees As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.SelectAttendee_2_32_Dark
                Else
                    Return My.Resources.SelectAttendee_2_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Like Image_SelectAttendees, the resource keeps a _2 before the size, and the dark name
        ''' places _Dark after the size.
        ''' </summary>
        Public ReadOnly Property Image_ViewSubscribersAttendees As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ViewSubscribersAttendees_2_32_Dark
                Else
                    Return My.Resources.ViewSubscribersAttendees_2_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' Themed _16 pair. It is separate from FieldProperties_16, which the next getter reads.
        ''' </summary>
        Public ReadOnly Property Image_TableFieldProperties As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.TableFieldProperties_16_Dark
                Else
                    Return My.Resources.TableFieldProperties_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads FieldProperties_16, not Image_Properties, which is unthemed.
        ''' </summary>
        Public ReadOnly Property Image_FieldProperties As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.FieldProperties_16_Dark
                Else
                    Return My.Resources.FieldProperties_16
                End If
            End Get
        End Property

        ''' <summary>
        ''' The resource has no size but ends in _Default, and the dark name adds _Dark after that,
        ''' giving Toggle_On_Default_Dark.
        ''' </summary>
        Public ReadOnly Property Image_Toggle_On As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Toggle_On_Default_Dark
                Else
                    Return My.Resources.Toggle_On_Default
                End If
            End Get
        End Property

        ''' <summary>
        ''' Pairs with Image_Toggle_On. A caller that swaps between the on and off images should
        ''' read both with the same UseDarkMode value, or the two states can show different themes.
        ''' </summary>
        Public ReadOnly Property Image_Toggle_Off As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Toggle_Off_Default_Dark
                Else
                    Return My.Resources.Toggle_Off_Default
                End If
            End Get
        End Property

        ''' <summary>
        ''' This reads ShareDocumentTeams. That is a different resource from
        ''' Share_Document_Teams_32, which Image_TeamsShareDocument uses.
        ''' </summary>
        Public ReadOnly Property Image_InsertDocument_Link As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ShareDocumentTeams_Dark
                Else
                    Return My.Resources.ShareDocumentTeams
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads a _16 pair. It is separate from ToggleFields_16 despite the shared prefix.
        ''' </summary>
        Public ReadOnly Property Image_ToggleFieldShading As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.ToggleFieldShading_16_Dark
                Else
                    Return My.Resources.ToggleFieldShading_16
                End If
            End Get
        End Property

        Public ReadOnly Property Image_ReloadToolbar As Bitmap
            Get
                If UseDarkMode Then
                    ' Removing _Dark from this name gives ReloadToolbar, which is not the name the
                    ' other branch reads.
                    Return My.Resources.ReloadToolbar_Dark
                Else
                    ' Here the light resource ends in _Light instead of carrying no suffix. A bulk
                    ' rename that assumes the usual X and X_Dark pairing has to treat this pair
                    ' separately.
                    Return My.Resources.ReloadToolbar_Light
                End If
            End Get
        End Property

        Public ReadOnly Property Image_TeamsShareDocument As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Share_Document_Teams_32_Dark
                Else
                    Return My.Resources.Share_Document_Teams_32
                End If
            End Get
        End Property

        ''' <summary>
        ''' The timer resources carry no size number, so the dark name is Start_Timer_Dark, formed
        ''' as for the Matter folder pair.
        ''' </summary>
        Public ReadOnly Property Image_Start_Timer As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Start_Timer_Dark
                Else
                    Return My.Resources.Start_Timer
                End If
            End Get
        End Property

        ''' <summary>
        ''' Mirrors Image_Start_Timer. Read both with the same flag value so that a start and stop
        ''' control shown together share one theme.
        ''' </summary>
        Public ReadOnly Property Image_Stop_Timer As Bitmap
            Get
                If UseDarkMode Then
                    Return My.Resources.Stop_Timer_Dark
                Else
                    Return My.Resources.Stop_Timer
                End If
            End Get
        End Property

    End Module

End Namespace
