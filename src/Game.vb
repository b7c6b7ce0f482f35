''' <summary>
''' Sets up the game's fixed resources and a few custom WinForms controls. FmodSoundInstall
''' registers the BGM and SE names with Fmod, and SeedGameData fills Painter.Roster with labels,
''' portrait entries and the numbered dialogue lines of three scenario groups. HoverPictureBox
''' redraws its own bitmap from the parent PictureBox's pixels plus a border and text, so it has to
''' sit inside a PictureBox that already holds an image. HoverLabel only swaps its ForeColor.
''' ScrollableList hosts a GraphicalGrid on the overlay's DisplayBox and re-raises the grid's row
''' events as its own protected events, which SelectableScrollList handles.
''' </summary>
Public Class EmptyBase

    ''' <summary>
    ''' サウンドデータ読込み: starts the sound library and registers the BGM (looping) and SE by
    ''' the names the screens play. The sound files are not shipped, so the sounds are silent.
    ''' </summary>
    Public Function FmodSoundInstall() As Boolean
        ' Init runs before any CreateSound call. The value returned at the end is read from
        ' Fmod.Initialized after every registration, not gathered from the individual CreateSound
        ' calls.
        Fmod.Init()
        ' The four names in this group pass True as the second argument, and the fifteen names in
        ' the next group pass False.
        For Each name As String In {"島", "航海", "戦闘", "探索"}
            Fmod.CreateSound(name, True)
        Next
        For Each name As String In {"お金", "剣攻撃", "槍攻撃", "弓攻撃", "モンスター攻撃", "罠地雷", "罠警報", "罠混乱", "罠眠りガス", "罠呪い", "罠落石", "罠召還", "罠トラバサミ", "作成", "建設"}
            Fmod.CreateSound(name, False)
        Next
        Return Fmod.Initialized
    End Function
End Class
Module DataSeeder
    ''' <summary>
    ''' All data goes into Painter.Roster through three calls: AddLabel(id, name, key),
    ''' AddEntry(speaker id, name, image key) and AddPlacement(group, speaker id, text, sequence).
    ''' </summary>
    Public Sub SeedGameData()
        'BGMと画像の追加
        With Painter.Roster
            ' Label ids 1 to 3 all pass the same third argument, so these three entries differ
            ' only by id and name.
            .AddLabel(1, "オープニング", "埠頭")
            .AddLabel(2, "エンディング1", "埠頭")
            .AddLabel(3, "エンディング2", "埠頭")

            '顔グラの設定
            .AddEntry(1, "ワスカル", "kg001")
            ' Speaker ids are registered out of numeric order (13 and 14 before 3, 12 before 8).
            ' Every non-zero second argument of the AddPlacement calls below is one of these ids.
            .AddEntry(2, "ウェブレイ", "kg002")
            .AddEntry(13, "役人", "kg013")
            ' Ids 13, 14 and 16 all use the image key kg013, so three speaker names share one
            ' portrait key.
            .AddEntry(14, "オークショニア", "kg013")
            .AddEntry(3, "ハルフォード", "kg003")
            .AddEntry(4, "マクミラン", "kg004")
            .AddEntry(5, "ローウェル", "kg005")
            .AddEntry(6, "アボット", "kg006")
            .AddEntry(7, "ウォード", "kg007")
            .AddEntry(12, "二ジョー", "kg012")
            .AddEntry(8, "エンバリー", "kg008")
            .AddEntry(10, "キャリスタ", "kg010")
            .AddEntry(9, "サーキス", "kg009")
            .AddEntry(11, "ヴィシャス", "kg011")
            .AddEntry(15, "船員", "kg015")
            .AddEntry(16, "事務次官", "kg013")

            'シナリオの設定
            '正式
            .AddPlacement(1, 1, "…98、99、100。確かに積荷を受け取ったので、ここにサインして取引終了だな", 1)
            ' Within group 1 the fourth argument counts up from 1 without gaps to 65. Adding a
            ' line in the middle means renumbering the lines after it to keep that run.
            .AddPlacement(1, 2, "若、おつかれさまでした。ロンデール王国へ向けて出航します", 2)

            '正式
            .AddPlacement(1, 0, "ロンデール王国到着後、再び出航した船上にて", 3)
            .AddPlacement(1, 1, "親父に命令された物を売って、命令された物を買ってくるだけの生活をいつまで続けるんだろう", 4)
            ' Multi-line text is built by joining pieces with + and vbCrLf. The trailing _ only
            ' continues the statement, so the stored string contains exactly the vbCrLf breaks
            ' written here.
            .AddPlacement(1, 2, "何事も基礎が重要ですぞ" + vbCrLf + "今はしっかりと取引のルールを覚える段階です" + vbCrLf + _
                       "若はロンデール王国御用達商人当主の息子として、まだまだ覚えなければならないことがございます", 5)
            .AddPlacement(1, 1, "文句を言っていても成長できないからな。次はジイの生まれ故郷のローフェ共和国で染料の仕入れか" + vbCrLf + _
                       "外国の商人は政府としか取引ができない国だったか？", 6)
            .AddPlacement(1, 2, "そうです" + vbCrLf + "ローフェ共和国は20の島々からなる国で、島で生産した物は島で消費する島産島消が基本で、" + vbCrLf + _
                       "市場を政府が管理しているので、商人許可証がない者はローフェ国民でも商取引ができません", 7)
            .AddPlacement(1, 1, "どの国でも商人は規制の対象か。近年、自由になったロンデール王国も昔は規制が厳しかったし" + vbCrLf + _
                       "ちなみに商人許可証はどうやったら入手できるんだ？", 8)
            .AddPlacement(1, 2, "商人許可証は200人限定で、税金や借金が払えなかったり、" + vbCrLf + _
                       "後継者がいなくて廃業すると、オークションに出品されます" + vbCrLf + _
                       "５年前にこの国を訪れたときのオークションでは100万ジェリーで落札されていました", 9)
            .AddPlacement(1, 1, "えっと、１エニスが２０ジェリーだから、5万エニスか" + vbCrLf + _
                       "5万エニスって、このガレオン船が買える値段だぞ！？" + vbCrLf + _
                       "そんな値段で売買されていたら、商人になりたくても一部の人間にしか買えないだろう", 10)
            .AddPlacement(1, 2, "許可証を持つ商人の下で働いて、結果を出して、後継者に指名されるのを目指すのが一般的ですね", 11)
            .AddPlacement(1, 1, "……僕は恵まれているんだな", 12)

            '正式
            .AddPlacement(1, 0, "ローフェ共和国到着", 13)
            .AddPlacement(1, 2, "我々の積荷は全て船から降ろしました", 14)
            .AddPlacement(1, 13, "ソーヴェラス商会様がお求めの染料はこちらです。お確かめください", 15)
            .AddPlacement(1, 1, "……そろっているな。あとはここにサインをして", 16)
            .AddPlacement(1, 13, "取引完了です。またよろしくお願いします", 17)
            .AddPlacement(1, 2, "予定より早く終わりましたので、出航までまだ時間があります", 18)
            .AddPlacement(1, 1, "すぐに出航できないのか？", 19)
            .AddPlacement(1, 2, "肉体労働で疲れている乗員に休息が必要です。無理をさせると反乱を招きますぞ" + vbCrLf + _
                       "確かこの近くにオークション会場がありますから、覗いて見ましょう", 20)
            .AddPlacement(1, 13, "オークション会場に行くのなら、この入札権を差し上げますよ" + vbCrLf + _
                        "これがないと会場に入れませんから", 21)
            .AddPlacement(1, 2, "5年前にきたときはそのような物なかったはずですが", 22)
            .AddPlacement(1, 13, "近年外国人の爆買いが問題になりまして、3年前から入札権制度ができたんです" + vbCrLf + _
                        "どうぞ", 23)
            .AddPlacement(1, 2, "ありがたく頂戴します", 24)

            '正式
            .AddPlacement(1, 0, "オークション会場にて", 25)
            .AddPlacement(1, 1, "この土器は結構レア物だぞ。学校の教科書に載っていたやつだ" + vbCrLf + _
                       "一万ジェリーで落として、ロンデールで売れば10倍、いや20倍くらい吹っかけられるな", 26)
            .AddPlacement(1, 2, "レプリカということはないんですか？　外国人観光客向けのお土産も多いと聞きますが", 27)
            .AddPlacement(1, 1, "それは後期ローフェ文化の土器だ" + vbCrLf + _
                       "この過剰な装飾は前期ローフェ文化の特徴で、レプリカを作るにはコストがかかりすぎるし、" + vbCrLf + _
                       "この燃えるような赤色の原料はまだ同定できていないはずだ。それに……", 28)
            .AddPlacement(1, 2, "若の美術品好きのスイッチを入れてしまった" + vbCrLf + _
                       "このカタログだけで飯が食えるといっていたけど本当かもしれない", 29)
            .AddPlacement(1, 1, "…ふう、つい語ってしまったな。オークション開始まで時間がないから急いで掘り出し物を探さないと", 30)
            .AddPlacement(1, 14, "おまたせしました。これよりオークション開始です", 31)
            .AddPlacement(1, 1, "ジイ、あの司会者をみてみろ。さっき港で取引した役人じゃないか", 32)
            .AddPlacement(1, 2, "落ち着いてください。顔の系統は似ていますが、別人です" + vbCrLf + _
                       "若は外国人だから、この国の人が同じ顔に見えるんですよ", 33)
            .AddPlacement(1, 14, "突然ではありますが、ここでカタログにない品があります" + vbCrLf + _
                        "さきほど、ウォード商会が倒産しました。まずはこの商人許可証のオークションを始めます！" + vbCrLf + _
                        "10万ジェリーからスタート", 34)
            .AddPlacement(1, 14, "20万、30万、50万、75万、100万" + vbCrLf + _
                        "ほかにいませんか？", 35)
            .AddPlacement(1, 14, "はい、110万。これ以上の人はいませんか？　いないようでしたら…", 36)
            .AddPlacement(1, 1, "120万", 37)
            .AddPlacement(1, 14, "はい、120万。もういませんか？　いないようなので120万でハンマープライス", 38)
            .AddPlacement(1, 2, "……契約書にサインをしてしまいましたが、120万のお金の工面はどうするんですか？", 39)
            .AddPlacement(1, 1, "船にある手持ちの20万ジェニーと残りの100万は銀行で引き出せば大丈夫だ" + vbCrLf + _
                       "リュリール銀行はローフェ共和国の国営銀行と提携しているから", 40)
            .AddPlacement(1, 2, "残念ながら、政府との取引以外は外国人の引き出し金額は一日1万ジェリーに制限されています", 41)
            .AddPlacement(1, 1, "えっ！？　知らなかった。落札書にサインしたからキャンセルできないし、納金待ってもらえないかな？", 42)
            .AddPlacement(1, 2, "今日中に全額納金しないと、オークション妨害行為で罪になってしまいます。何とか工面しないと", 43)
            .AddPlacement(1, 1, "銀行に行ってくる。船で待っててくれ", 44)

            '正式
            .AddPlacement(1, 0, "三時間後", 45)
            .AddPlacement(1, 2, "どうなりましたか？", 46)
            .AddPlacement(1, 1, "100万は借りられたよ。ただ…", 47)
            .AddPlacement(1, 2, "どうしました？", 48)
            .AddPlacement(1, 1, "足元見られた。年の二乗*100ジェリーの利子を季節ごとに払わなければならない", 49)
            .AddPlacement(1, 2, "一年目は季節ごとに100ジェリーですが、十年目は10000ジェリーですか" + vbCrLf + _
                       "ローフェ諸島は四季節で一年なので、最初の数年は何とかなりそうですが、" + vbCrLf + _
                       "それ以降はかなりの儲けを出せるようにならないと、利子の支払いに苦しむことになりそうです", 50)
            .AddPlacement(1, 1, "そうだ、さらに二十年以内に100万ジェリーを一括で払えない場合、外国商人証を取り上げられる", 51)
            .AddPlacement(1, 2, "ローフェ共和国と交易できる外国商人証を？　これを獲得するのに当主がどれほど苦労したことか" + vbCrLf + _
                       "それを失ったら、さすがに若でも", 52)
            .AddPlacement(1, 1, "親父に勘当されるだろうな", 53)
            .AddPlacement(1, 2, "一度、ロンデール王国に戻って、お金を引き出してくるわけにはいかないのですか？", 54)
            .AddPlacement(1, 1, "パスポートを取り上げられてるから駄目だな", 55)
            .AddPlacement(1, 2, "外国商人証に名前がない人間が、外国からお金を持ち込むのも禁止されていますから、" + vbCrLf + _
                       "私がロンデール王国に戻って持ってくるのも駄目ですね", 56)
            .AddPlacement(1, 1, "要はこの国で商人としてお金を稼ぐしかないわけだ" + vbCrLf + _
                       "手紙に事情を書いたから、ジイは国に戻って親父にこれを渡してくれ", 57)
            .AddPlacement(1, 2, "若の護衛を任されている以上私も戻るわけには参りません" + vbCrLf + _
                       "手紙は私の部下から渡してもらいましょう", 58)
            .AddPlacement(1, 1, "これは僕が招いた事だから、ジイを巻き込むわけにはいかない", 59)
            .AddPlacement(1, 2, "この国の法律を知らないのに大丈夫ですか？" + vbCrLf + _
                       "違反した場合、下手をすると商人許可証を取り上げられますよ", 60)
            .AddPlacement(1, 1, "……わかった。一緒に残ってくれ" + vbCrLf + _
                       "では、僕たちが乗ってきた船をロンデールへ向けて出航を", 61)
            .AddPlacement(1, 2, "……出航させました" + vbCrLf + _
                       "しかし、船はどうするのです？　船がなければ交易できませんよ", 62)
            .AddPlacement(1, 1, "この商人許可証の元の持ち主の船が貰えると書いてある" + vbCrLf + _
                       "つまり120万ジェリーは船込みの値段だ", 63)
            .AddPlacement(1, 2, "……これですか", 64)
            .AddPlacement(1, 1, "これだな。バルシャと言ったっけ。歴史の授業で見たことがあるが、実物を見たのは初めてだ" + vbCrLf + _
                       "ガレオン船の十分の一の積載量もないが、維持費は非常に安い" + vbCrLf + _
                       "さっそく市場で商品を仕入れてこよう", 65)

            'マップチェンジ

            '正式
            .AddPlacement(3, 2, "売り上げ400万達成、ランク5の闘技場で優勝したことで、ワスカル商会の影響力が強まっています" + vbCrLf + _
                       "国民の知名度もうなぎのぼりで、ワスカル様の政界進出を望む声も出始めています", 1)
            ' Group 3 is written before group 2 in the source and restarts its sequence at 1. It
            ' runs to 31, ending with the closing title text.
            .AddPlacement(3, 1, "あれから、ずっと言い続けてきた海外商人証を手に入れるときが来たか", 2)

            '正式
            .AddPlacement(3, 0, "image/行政府", 3)
            .AddPlacement(3, 13, "これはこれは、ワスカル商会の方がた" + vbCrLf + _
                        "どのようなご用件でしょう", 4)
            .AddPlacement(3, 13, "海外と交易するための海外商人証の発行を希望ですね" + vbCrLf + _
                        "少々お待ちいただけますか", 5)
            .AddPlacement(3, 1, "この前とぜんぜん対応が違うぞ", 6)
            .AddPlacement(3, 2, "下手な対応をしたら、国民を敵に回しますからな" + vbCrLf + _
                       "なにより、ワスカル様が政治家になったときのことを考えて、心証をよくしようとしているのでしょう", 7)
            .AddPlacement(3, 1, "この国の商人の中にも海外と直接取引したいと思っている連中はいるからな" + vbCrLf + _
                       "彼らは僕が海外商人証を手に入れられなければ政治家になると思っているし、" + vbCrLf + _
                       "バックアップすると言ってくれている", 8)

            '正式
            .AddPlacement(3, 13, "おまたせしました" + vbCrLf + _
                        "こちらが商人交易省の事務次官です", 9)
            .AddPlacement(3, 2, "全ての経済活動を管轄する省のトップ自らお越しです", 10)
            .AddPlacement(3, 1, "いままで何度も会談の申請をしても断られ続けてきた相手が来てくれたか", 11)
            ' Speaker 16 appears only in group 3, at sequences 12, 14, 17 and 19.
            .AddPlacement(3, 16, "お断りさせていただいたのは、けっして嫌がらせでお会いしなかったわけではなく、" + vbCrLf + _
                        "互いに妥協できない段階でお会しても決裂するだけで、" + vbCrLf + _
                        "その後、感情的になって修復できない亀裂を生じさせないためです", 12)
            .AddPlacement(3, 1, "それが会いにきたということは妥協できるようになったと", 13)
            .AddPlacement(3, 16, "ええ、一季節の売り上げ400万ジェリーを達成した商人が希望する場合は、" + vbCrLf + _
                        "海外商人証を発行することになりました" + vbCrLf + _
                        "どうぞ、これを", 14)
            .AddPlacement(3, 2, "おお、海外商人証ですぞ", 15)
            .AddPlacement(3, 1, "今のところこれを手に入れられるのはワスカル商会だけ、あまりにも条件が厳しくないか", 16)
            .AddPlacement(3, 16, "20の島からなるわが国では、商人はバランサーなのです" + vbCrLf + _
                        "誰もが海外と交易して、島の経済が衰退してしまっては国が乱れ、崩壊します", 17)
            .AddPlacement(3, 1, "できるだけ自由な経済活動をしたほうが国が強くなると考える僕とは意見が違うから、" + vbCrLf + _
                       "ここが妥協点ということか", 18)
            .AddPlacement(3, 16, "そういうことです" + vbCrLf + _
                        "意見の相違はありますが、国民だけでなく我々も商人の先駆者としてワスカル商会に期待しています", 19)

            'マップチェンジ

            '正式
            .AddPlacement(3, 0, "image/init", 20)
            .AddPlacement(3, 2, "ついにソーヴェラス商会と同じ舞台に立てましたね", 21)
            .AddPlacement(3, 1, "……そうだな", 22)
            .AddPlacement(3, 2, "浮かない顔をしていますが、何か心配事でも", 23)
            .AddPlacement(3, 1, "ソーヴェラス商会も大きいが、世界にはそれ以上の商会がいくつもある" + vbCrLf + _
                       "海外で交易すると、これからはそういう巨大な商会と争うことになる" + vbCrLf + _
                       "果たして僕は彼らと渡り合えるだろうか", 24)
            .AddPlacement(3, 2, "この国に来て、いきなり借金100万ジェリーを背負ったことを思い出してください" + vbCrLf + _
                       "小さな船一隻からはじめて、いまや押しも押されぬ大船団ですぞ", 25)
            .AddPlacement(3, 1, "そうだった、しかもいまではたくさんの仲間に恵まれている" + vbCrLf + _
                       "よし船に戻ろう", 26)

            'マップチェンジ

            '正式
            .AddPlacement(3, 0, "image/船長室", 27)
            .AddPlacement(3, 1, "みんなの助力もあり、ついに海外商人証が発行された" + vbCrLf + _
                       "この国だけでなく、これからは海外とも交易ができる" + vbCrLf + _
                       "これからも僕を信じてついて来てくれ", 28)
            .AddPlacement(3, 0, "沸きあがる歓声と拍手で部屋は満たされた", 29)
            .AddPlacement(3, 2, "ワスカル様、次はどこに向かいますか？", 30)
            ' vbCrLf + vbCrLf leaves one empty line between the two parts of this last group-3
            ' text.
            .AddPlacement(3, 1, "次の目的地は……" + vbCrLf + vbCrLf + _
                       "王国見聞録Ⅲ　完", 31)

            '以下体験版

            .AddPlacement(2, 1, "やっと借金のないきれいな体になったぞ", 1)
            ' Group 2 starts at sequence 1 and runs to 35. Its sequences 12 to 15 consist only of
            ' speaker-0 texts.
            .AddPlacement(2, 2, "ご苦労様でした" + vbCrLf + _
                       "それでどうしますか？", 2)
            .AddPlacement(2, 1, "どうする、とは？", 3)
            .AddPlacement(2, 2, "ロンデール王国への帰国です" + vbCrLf + _
                       "長いこと当主にも会っていませんし、今後の指示をいただかないと", 4)
            .AddPlacement(2, 1, "そうだな、一度は戻る必要があるか" + vbCrLf + _
                       "なにしろ宣戦布告しないといけないからな", 5)
            .AddPlacement(2, 2, "なんですと！" + vbCrLf + _
                       "いきなり何を言い出すんですか？", 6)
            .AddPlacement(2, 1, "自分の商会を作ったんだから、当然だろう" + vbCrLf + _
                       "新しい商会を作った者は、親子、兄弟でも他人とする、我がソーヴェラス家の掟だ", 7)
            .AddPlacement(2, 2, "しかしそれは、今回の場合は事情が事情ですし、当主もわかってくれるはずです", 8)
            .AddPlacement(2, 1, "この国に残ることになったとき、親父に宛てた手紙を渡しただろう" + vbCrLf + _
                       "そこで宣言しているんだ、借金を返せても返せなくても、独立してやっていくから援助は不要、と", 9)
            .AddPlacement(2, 2, "あのとき、そこまでの覚悟をしていたのですか" + vbCrLf + _
                       "でしたら、私からいうことはありません、若、いやワスカル様についていきます", 10)
            .AddPlacement(2, 1, "ありがとう、今後も僕の右腕として頼む", 11)

            .AddPlacement(2, 0, "《王国見聞録Ⅲ》" + vbCrLf + _
                       "§製作　ixrotra" + vbCrLf + _
                       "§企画　almetia", 12)
            .AddPlacement(2, 0, "素材提供" + vbCrLf + _
                       "BGM　MusMus様" + vbCrLf + _
                       "SE　ザ･マッチメイカァズ2nd様", 13)
            .AddPlacement(2, 0, "グラフィック合成器　SmokingWOLF様" + vbCrLf + _
                       "罠エフェクト　ぴぽや様", 14)
            .AddPlacement(2, 0, "そして、プレイしていただいたあなたに感謝", 15)

            'マップチェンジ

            .AddPlacement(2, 0, "ソーヴェラス商会に宣戦布告、そして帰国", 16)
            .AddPlacement(2, 2, "鼻で笑われてしまいましたね", 17)
            .AddPlacement(2, 1, "ローフェ共和国の商人許可証は国内専用の商取引しかできないからな" + vbCrLf + _
                       "外国の商人にローフェ共和国政府と直接取引できる外国商人証を発行することはあっても、" + vbCrLf + _
                       "国内の商人に外国へ行って商取引する海外商人証はいまだかつて発行されたことがない", 18)
            .AddPlacement(2, 2, "つまり現状では、ソーヴェラス商会と同じ舞台に立つことができないわけですね", 19)
            .AddPlacement(2, 1, "よく顔を出す、商人許可課に相談してみるか", 20)
            .AddPlacement(2, 0, "image/行政府", 21)
            ' Sequences 22 to 26 share the same first line and differ only in the two office names
            ' on the second line, so each is stored as its own entry.
            .AddPlacement(2, 13, "外国との交易ができる海外商人証ですか？" + vbCrLf + _
                        "うーん、そういうのは商人許可課ではなく、交易政策課へ行ってみたらどうですか", 22)
            .AddPlacement(2, 13, "外国との交易ができる海外商人証ですか？" + vbCrLf + _
                        "うーん、そういうのは交易政策課ではなく、通商技術課へ行ってみたらどうですか", 23)
            .AddPlacement(2, 13, "外国との交易ができる海外商人証ですか？" + vbCrLf + _
                        "うーん、そういうのは通商技術課ではなく、商務情報課へ行ってみたらどうですか", 24)
            .AddPlacement(2, 13, "外国との交易ができる海外商人証ですか？" + vbCrLf + _
                        "うーん、そういうのは商務情報課ではなく、交易振興課へ行ってみたらどうですか", 25)
            .AddPlacement(2, 13, "外国との交易ができる海外商人証ですか？" + vbCrLf + _
                        "うーん、そういうのは交易振興課ではなく、商人許可課へ行ってみたらどうですか", 26)
            .AddPlacement(2, 0, "image/init", 27)
            .AddPlacement(2, 1, "たらい回しにされたぞ", 28)
            .AddPlacement(2, 2, "ワスカル様には政府に対する影響力がないということですね", 29)
            .AddPlacement(2, 1, "影響力か、商人としての実績がまだまだということか" + vbCrLf + _
                       "一季節で400万くらい売上を出せばいいのか", 30)
            .AddPlacement(2, 2, "それぐらいの実績も必要ですが、やはり国民の人気も必要かと" + vbCrLf + _
                       "政府も人気者の提言には耳を貸さざるを得ないでしょう", 31)
            .AddPlacement(2, 1, "商人に人気を求められても困るな" + vbCrLf + _
                       "闘技場のスターじゃないんだから" + vbCrLf + _
                       "あっ、そうか、ランク5の闘技場で優勝すればいいのか", 32)
            .AddPlacement(2, 2, "この国では政治家になる早道は闘技場で優勝することといわれるくらい優勝者は人気がありますが、" + vbCrLf + _
                       "いくらなんでもワスカル様の戦闘力でランク5の優勝は困難です", 33)
            .AddPlacement(2, 1, "別に僕が優勝する必要はない" + vbCrLf + _
                       "ワスカル商会にはランク5を優勝できる人物がいると知れ渡れば、代表の僕の発言力も高まる", 34)
            ' Sequence 35 is the last group-2 line and the final call in the With block.
            .AddPlacement(2, 2, "なるほど、では次の目標は、一季節の売り上げ400万とランク5の闘技場で優勝ですね", 35)
        End With
    End Sub
End Module
''' <summary>
''' A PictureBox that paints its own bitmap: the part of the parent PictureBox's image that lies
''' beneath it, a 1-pixel border, and text whose colour changes while the pointer is over it.
''' </summary>
Public Class HoverPictureBox
    Inherits PictureBox
    Private _hoverColor As Color
    Private _textColor As Color
    Private _borderColor As Color
    Private _text As String
    Private _textFont As Font
    ''' <summary>
    ''' _isHovering is set only by the MouseEnter and MouseLeave handlers. RenderOverlay reads it to
    ''' choose the text colour.
    ''' </summary>
    Private _isHovering As Boolean
    Private _textAlignment As StringAlignment = StringAlignment.Center
    ''' <summary>
    ''' When _hoverEnabled is False, the text keeps _textColor even while the pointer is over the
    ''' control.
    ''' </summary>
    Private _hoverEnabled As Boolean = True
    ''' <summary>
    ''' Setting HoverEnabled, TextAlignment or TextFont does not redraw anything. The change appears
    ''' on the next RenderOverlay, unlike the Text and colour setters below.
    ''' </summary>
    Public Shadows Property HoverEnabled As Boolean
        Get
            Return _hoverEnabled
        End Get
        Set(ByVal value As Boolean)
            _hoverEnabled = value
        End Set
    End Property
    Public Shadows Property TextAlignment As StringAlignment
        Get
            Return _textAlignment
        End Get
        Set(ByVal value As StringAlignment)
            _textAlignment = value
        End Set
    End Property
    Public Property TextFont As Font
        Get
            Return _textFont
        End Get
        Set(ByVal value As Font)
            _textFont = value
        End Set
    End Property
    ''' <summary>
    ''' Shadows hides the base Text property. Text assigned through a reference typed as PictureBox
    ''' goes to the base property and is never drawn by RenderOverlay.
    ''' </summary>
    Public Shadows Property Text As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
            RenderOverlay()
        End Set
    End Property
    Public Property HoverColor As Color
        Get
            Return _hoverColor
        End Get
        Set(ByVal value As Color)
            _hoverColor = value
            RenderOverlay()
        End Set
    End Property
    Public Property TextColor As Color
        Get
            Return _textColor
        End Get
        Set(ByVal value As Color)
            _textColor = value
            RenderOverlay()
        End Set
    End Property
    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
            RenderOverlay()
        End Set
    End Property
    ''' <summary>
    ''' The rectangle is one pixel smaller than the control because DrawRectangle's outline reaches
    ''' x + width. For an 80 x 20 box it spans pixels 0 to 79 and 0 to 19, the last visible column
    ''' and row.
    ''' </summary>
    Private Sub DrawBorder(ByRef g As Graphics)
        Dim borderPen As New Pen(BorderColor, 1)
        With Me
            g.DrawRectangle(borderPen, New Rectangle(0, 0, .Width - 1, .Height - 1))
        End With
        borderPen.Dispose()
    End Sub
    ''' <summary>
    ''' Does nothing while Image is Nothing. Property setters called before the ImageSize setter
    ''' creates the bitmap store their value without drawing.
    ''' </summary>
    Public Sub RenderOverlay()
        If Not IsNothing(Image) Then
            Using g As Graphics = Graphics.FromImage(Image)
                ' Parent is converted to PictureBox here, so the control must sit inside a
                ' PictureBox, as the constructor arranges, and that parent must have an Image.
                Dim parentBox As PictureBox = Parent
                With g
                    ' Copies the parent's pixels under this control to 0,0. For example, a box at
                    ' (100, 40) sized 80 x 20 takes parent pixels 100 to 179 by 40 to 59. Painting
                    ' this background first wipes the previous text before the new text is drawn.
                    .DrawImage(parentBox.Image, 0, 0, New Rectangle(Left, Top, Width, Height), GraphicsUnit.Pixel)
                End With
                ' The border is drawn before the text, so any text reaching the edge is drawn over
                ' the border.
                DrawBorder(g)
                ' The hover colour applies only when both flags are True. Vertical alignment is
                ' always centred, and horizontal alignment follows _textAlignment.
                If _isHovering = True AndAlso _hoverEnabled = True Then
                    CommonUtils.DrawText(g, _text, _textFont, New Rectangle(0, 0, Width, Height), _hoverColor, _textAlignment, StringAlignment.Center, True)
                Else
                    CommonUtils.DrawText(g, _text, _textFont, New Rectangle(0, 0, Width, Height), _textColor, _textAlignment, StringAlignment.Center, True)
                End If
            End Using
            ' The bitmap was changed in place without assigning a new Image, so Refresh is what
            ' makes the control repaint with the new pixels.
            Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Get returns the control's Size, not the bitmap's. Set only acts while Image is Nothing, so
    ''' only the first assignment creates the bitmap, and later ones leave both Image and Size
    ''' unchanged.
    ''' </summary>
    Public Shadows Property ImageSize As Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As Size)
            If IsNothing(Image) Then
                Dim canvas As Bitmap = CommonUtils.CreateBitmap(value.Width, value.Height)
                ' Image is assigned before Size because setting Size raises SizeChanged, whose
                ' handler calls RenderOverlay, which needs Image. RenderOverlay then runs once
                ' more on the following line.
                Image = canvas
                Size = value
                RenderOverlay()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Fields are set directly rather than through the properties, so no RenderOverlay runs before
    ''' a bitmap exists. Adding the control to dataPb.Controls makes dataPb the Parent whose image
    ''' RenderOverlay copies.
    ''' </summary>
    Public Sub New(ByVal dataPb As PictureBox)
        With Me
            .Name = "PictureBox"
            .BackColor = Color.Transparent

            _textColor = Color.White
            _hoverColor = Color.Gold
            _borderColor = Color.White
        End With
        dataPb.Controls.Add(Me)
    End Sub
    Private Sub HoverPictureBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        _isHovering = True
        RenderOverlay()
    End Sub
    Private Sub HoverPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        _isHovering = False
        RenderOverlay()
    End Sub
    ''' <summary>
    ''' Any resize redraws, including the one made by the ImageSize setter.
    ''' </summary>
    Private Sub HoverPictureBox_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        RenderOverlay()
    End Sub
End Class
Partial Public Class HoverLabel
    Inherits Label
    ''' <summary>
    ''' _defaultColor is applied only on MouseLeave. The constructor never copies it into ForeColor,
    ''' so the label keeps its initial ForeColor until the pointer first leaves.
    ''' </summary>
    Private _defaultColor As Color = Color.White
    Private _hoverColor As Color = Color.Gold
    ''' <summary>
    ''' Setting either colour does not change ForeColor at once. It takes effect on the next
    ''' MouseEnter or MouseLeave.
    ''' </summary>
    Public Shadows Property HoverColor As Color
        Get
            Return _hoverColor
        End Get
        Set(ByVal value As Color)
            _hoverColor = value
        End Set
    End Property
    Public Shadows Property DefaultColor As Color
        Get
            Return _defaultColor
        End Get
        Set(ByVal value As Color)
            _defaultColor = value
        End Set
    End Property
    Public Sub New()
        Name = "Label"
        ' MouseEnter is wired here with AddHandler, while MouseLeave uses a Handles clause. Both
        ' handlers run for this control's own events.
        AddHandler MouseEnter, AddressOf HoverLabel_MouseEnter
    End Sub
    Private Sub HoverLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        ForeColor = _hoverColor
    End Sub
    Private Sub HoverLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        ForeColor = _defaultColor
    End Sub
End Class
''' <summary>
''' Wraps a GraphicalGrid inside the ChoiceOverlay's DisplayBox and re-raises the grid's row events
''' as protected events for subclasses. The column name and optional row name given to LoadItems
''' decide which cell, if any, is reported through ValueChanged.
''' </summary>
Public Class ScrollableList
    Inherits ChoiceOverlay
    Protected Delegate Sub RowClickHandler(ByVal MouseRow As Integer, ByVal DataCols As Integer)
    Protected Delegate Sub RowSelectHandler(ByVal SelectRow As Integer, ByVal DataCols As Integer)
    Protected Delegate Sub ValueChangedHandler(ByVal value As String)
    Protected Delegate Sub ActionHandler()
    Protected Event RowClicked As RowClickHandler
    Protected Event RowSelected As RowSelectHandler
    Protected Event ValueChanged As ValueChangedHandler
    Protected Event ActionTriggered As ActionHandler
    Protected WithEvents ScrollPanel As GraphicalGrid
    ''' <summary>
    ''' LoadItems sets these two fields and the MouseRowChanged handler reads them. While
    ''' _subcategory is empty, ValueChanged is never raised. For example, calling LoadItems without
    ''' rowName stores "" and turns it off.
    ''' </summary>
    Protected _category As String = ""
    Protected _subcategory As String = ""
    ''' <summary>
    ''' The grid is hidden first and shown again only if items has at least one element. An empty
    ''' list therefore leaves the grid hidden without reloading it. Headers come from
    ''' Painter.LocalText.GetGroupHeaders for the same colName.
    ''' </summary>
    Protected Sub LoadItems(ByRef items As ArrayList, ByVal colName As String, Optional ByVal rowName As String = "")
        _category = colName
        _subcategory = rowName
        ScrollPanel.Visible = False
        If items.Count > 0 Then
            ScrollPanel.LoadGrid(Painter.LocalText.GetGroupHeaders(colName), items, True)
            ScrollPanel.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Forwards True to the base overlay's ShowBackdrop.
    ''' </summary>
    Protected Sub RefreshDisplay()
        ShowBackdrop(True)
    End Sub
    Protected Sub New(ByVal dataPb As PictureBox, ByVal valueName As String, Optional ByVal valueVisible As Boolean = True, Optional ByVal valueFormulaAutoFitName As String = "", Optional ByVal valueDirectInputMode As Boolean = False)
        MyBase.New(dataPb, valueName, valueVisible, valueFormulaAutoFitName, valueDirectInputMode)
        With Me
            ' Created after MyBase.New, drawing onto DisplayBox.Image at offset (20, 55). It stays
            ' hidden until LoadItems receives a non-empty list.
            .ScrollPanel = New GraphicalGrid(New Point(20, 55), .DisplayBox.Image, False)
            With .ScrollPanel
                .IsLocked = False
                .LiveUpdate = False
                ' Rows are 21 pixels high with 21 rows visible at once. The scroll background is
                ' the bitmap stored under スクロール.
                .RowHeight = 21
                .VisibleRows = 21
                .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
                .Visible = False
            End With
            .DisplayBox.Controls.Add(.ScrollPanel)
        End With
    End Sub
    ''' <summary>
    ''' Leaving a grid row is reported to subclasses as ActionTriggered.
    ''' </summary>
    Private Sub ScrollPanel_RowLeave() Handles ScrollPanel.RowLeave
        RaiseEvent ActionTriggered()
    End Sub
    ''' <summary>
    ''' RowClicked is raised first on every mouse row change. The cell value follows only when a row
    ''' name was given to LoadItems.
    ''' </summary>
    Private Sub ScrollPanel_MouseRowChanged(ByVal MouseRow As Integer, ByVal DataCols As Integer) Handles ScrollPanel.MouseRowChanged
        RaiseEvent RowClicked(MouseRow, DataCols)
        If _subcategory <> "" Then
            ' The FindColumnIndex result is lowered by one before it is used as the cell column. For example,
            ' a result of 3 reads column 2.
            RaiseEvent ValueChanged(ScrollPanel.GetCellText(MouseRow, Painter.LocalText.FindColumnIndex(_category, _subcategory) - 1))
        End If
    End Sub
    Private Sub ScrollPanel_RowSelected(ByVal SelectRow As Integer, ByVal DataCols As Integer) Handles ScrollPanel.RowSelected
        RaiseEvent RowSelected(SelectRow, DataCols)
    End Sub
End Class
Partial Public Class SelectableScrollList
    Inherits ScrollableList
    Private Sub OnReload()

    End Sub
    ''' <summary>
    ''' Redraws the backdrop through RefreshDisplay before calling OnReload.
    ''' </summary>
    Public Sub Reload()
        MyBase.RefreshDisplay()
        OnReload()
    End Sub
    ''' <summary>
    ''' Passes every argument unchanged to ScrollableList, which builds the hidden grid.
    ''' </summary>
    Public Sub New(ByVal dataPb As PictureBox, ByVal valueName As String, Optional ByVal valueVisible As Boolean = True, Optional ByVal valueFormulaAutoFitName As String = "", Optional ByVal valueDirectInputMode As Boolean = False)
        MyBase.New(dataPb, valueName, valueVisible, valueFormulaAutoFitName, valueDirectInputMode)
    End Sub
    ''' <summary>
    ''' Selecting a choice in the base overlay closes the overlay.
    ''' </summary>
    Private Sub OnChoiceSelected() Handles MyBase.ChoiceSelected
        HideOverlay()
    End Sub
    Private Sub OnRowClicked(ByVal MouseRow As Integer, ByVal DataCols As Integer) Handles MyBase.RowClicked

    End Sub
    Private Sub OnValueChanged(ByVal value As String) Handles MyBase.ValueChanged

    End Sub
End Class
