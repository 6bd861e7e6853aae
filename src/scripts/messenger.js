// The home page's client: just the members that Default.aspx calls.
var UserCollection = {
    users: {},
    addUser: function (user) { this.users[user.UserKey] = user; }
};

var WEBACTION = {
    EncKey: "",
    UserKey: "",
    showUser: function () { $("#self").show(); },
    // Shows the signed-in user beside the name (self), or any other user in the list of users.
    displayUser: function (user, self) {
        var text = user.GroupName + (user.UserStatus ? " - " + user.UserStatus : "");
        if (self) { $("#selfinfo").text(text); return; }
        $("<li>").text(user.DisplayName + " (" + text + ")").appendTo("#users");
    },
    // Loads the online users.
    init: function () {
        $.getJSON("SendMessage.aspx", { type: 102, sessionkey: WEBACTION.EncKey }, function (users) {
            $.each(users, function (i, user) {
                UserCollection.addUser(user);
                WEBACTION.displayUser(user, false);
            });
        });
    },
    logout: function () { location.href = "Logout.aspx?sessionkey=" + encodeURIComponent(WEBACTION.EncKey); }
};
