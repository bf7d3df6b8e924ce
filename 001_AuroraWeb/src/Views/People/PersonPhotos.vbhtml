@ModelType PersonWebViewModel
@* A person's photos: the default one, those to remove, the new uploads (kept in ~/TempImages) and a file to add. *@
<fieldset id="photos">
    <legend>Photos</legend>
    @For Each photo As Valvivio.ValvivioImage In Model.Photos.Where(Function(p) Not p.IsNew)
        @<div class="photo">
            <a href="@Url.Action("FullSizePersonThumbnail", "People", New With {.personID = Model.ID, .imageID = photo.ID})"><img src="@Url.Action("SmallPersonThumbnail", "People", New With {.personID = Model.ID, .imageID = photo.ID})" alt="" /></a>
            <input type="radio" name="DefaultPhotoID" value="@photo.ID" @(If(photo.IsDefault, "checked", "")) /> default
            <input type="checkbox" name="RemovedPhotoIDs" value="@photo.ID" /> remove
        </div>
    Next
    @For Each added As String In Model.AddedPhotoIDs
        @<div class="photo">
            <img src="@Url.Action("NewSmallPersonThumbnail", "People", New With {.imageID = added})" alt="" />
            <input type="hidden" name="AddedPhotoIDs" value="@added" />
            <input type="radio" name="DefaultPhotoID" value="@added" @(If(added = Model.DefaultPhotoID, "checked", "")) /> default
        </div>
    Next
    <div class="field"><label for="Photo">Add a photo</label> <input type="file" id="Photo" name="Photo" /></div>
</fieldset>
