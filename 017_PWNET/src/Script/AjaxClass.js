// Script of 009's upload page (applications/fileupload/fileuploadengine.aspx?id=<control>&acceptedFiles=pdf,jpg...), framed by
// the FileUpload control. Its form (class "dropzone") becomes a Dropzone (Script/dropzone.js, Debian's libjs-dropzone) that posts
// the chosen or dropped file as field "file" with the form's own fields; when the page has saved it, the parent window gets
// OriginalUploadedFile and OriginalUploadedFileType and the control's hidden <control>_EVENTOUPLOAD button is clicked.
function QueryValue(n) { var m = new RegExp('[?&]' + n + '=([^&]*)', 'i').exec(location.search); return m ? decodeURIComponent(m[1].replace(/\+/g, ' ')) : ''; }
// "pdf,jpg" as Dropzone reads it (".pdf,.jpg"); a MIME type stays; none accepts every file
function AcceptedFiles(v) {
  if (!v) return null;
  return v.split(',').map(function (e) { e = e.trim(); return e.charAt(0) == '.' || e.indexOf('/') >= 0 ? e : '.' + e; }).join(',');
}
function FileUploaded(id, file) {
  var p = window.parent; p.OriginalUploadedFile = file.name; p.OriginalUploadedFileType = file.type;
  var b = p.document.getElementById(id + '_EVENTOUPLOAD'); if (b) b.click();
}
document.addEventListener('DOMContentLoaded', function () {
  var f = document.querySelector('form.dropzone'), id = QueryValue('id');
  if (!f || typeof Dropzone == 'undefined') return;
  Dropzone.autoDiscover = false;
  new Dropzone(f, { paramName: 'file', acceptedFiles: AcceptedFiles(QueryValue('acceptedFiles')),
    init: function () { this.on('success', function (file) { FileUploaded(id, file); }); } });
});
