<h1>portal.example</h1>
<p>Sign in to the client.</p>
