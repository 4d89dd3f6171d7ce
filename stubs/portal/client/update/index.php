<h1>Update</h1>
<p>A new version of the client is ready.</p>
