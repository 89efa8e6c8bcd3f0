<!-- Stub of the maker's home page: served by nginx from stubs/sites, not the real page. -->
<html>
<head><title>Picture Browser home</title></head>
<body>
<h1>Picture Browser</h1>
<p>Browse: <a href="http://sfbay.craigslist.org/sss/">sfbay - for sale</a> | <a href="http://sfbay.craigslist.org/search/sss?query=bike">sfbay - search for bike</a></p>
<h2>Favorite searches</h2>
<div id="favsearches">No favorite searches yet.</div>
<h2>Favorite posts</h2>
<p><a href="javascript:window.external.FavoriteSimpleView()">Simple view</a> | <a href="javascript:window.external.FavoriteDetailedView()">Detailed view</a></p>
<div id="replace">No favorite posts yet.</div>
</body>
</html>
