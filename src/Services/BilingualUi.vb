' Translates Windows Forms interface text between Vietnamese, which is the source text, and
' Simplified Chinese. T is the single lookup point: it combines a static Vietnamese-to-Chinese
' table, a Chinese-to-Vietnamese table derived from it with Vietnamese overrides for English
' labels, and pairs registered at run time through L. Apply, ApplyItems and ApplyAllOpenForms walk
' controls, tool strip items and list view columns, remember the first text seen on each element,
' and reassign Text from T of that remembered text on every pass. The chosen language is loaded
' from a settings file when the class initializes and is saved by SetLanguage, which leaves
' refreshing open forms to ApplyAllOpenForms.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

Namespace Services
    ''' <summary>
    ''' Service song ngu dich van ban cua giao dien.
    ''' Tieng Viet la ngon ngu mac dinh, tieng Trung la ngon ngu thay the.
    ''' </summary>
    Public NotInheritable Class BilingualUi
        ''' <summary>
        ''' Maps the displayed source text (mostly Vietnamese, plus some English labels such as
        ''' "Rotate" or "Bates") to Chinese, and is used only in Chinese mode. Keys compare
        ''' ordinally ignoring case, so "Mở" and "MỞ" would be the same key. The From initializer
        ''' calls Add, so a second key equal to an existing one ignoring case throws when the class
        ''' is first used and makes the whole type fail to initialize. Several keys share a Chinese
        ''' value, for example "Thêm chữ" and "Thêm văn bản" both giving "添加文本".
        ''' </summary>
        Private Shared ReadOnly _translations As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"TRANG CHỦ", "首页"},
            {"CHÈN", "插入"},
            {"CHUYỂN ĐỔI", "转换"},
            {"BẢO MẬT", "安全"},
            {"XEM", "查看"},
            {"BỐ CỤC TRANG", "页面布局"},
            {"ĐỊNH DẠNG", "格式"},
            {"SỬA VĂN BẢN", "编辑文本"},
            {"Tất cả", "全部"},
            {"Chỉ trang lẻ", "仅奇数页"},
            {"Chỉ trang chẵn", "仅偶数页"},
            {"THÔNG TIN PHẦN MỀM", "软件信息"},
            {"Ngôn ngữ", "语言"},
            {"Ẩn hoặc hiện thanh công cụ", "隐藏或显示工具栏"},
            {"CHỨNG THỰC TÀI LIỆU", "文档认证"},
            {"Đã chứng thực tài liệu.", "文档已认证。"},
            {"Đã ký tài liệu bằng chứng thư số.", "已使用数字证书签署文档。"},
            {"Không phát hiện XObject nào lặp lại trên ít nhất 50% số trang.", "未检测到在至少 50% 页面中重复出现的 XObject。"},
            {"Bạn sắp xóa Watermark khỏi tài liệu đang chỉnh sửa.", "即将从当前编辑的文档中删除水印。"},
            {"Nên dùng Lưu thành để giữ lại bản PDF gốc.", "建议使用「另存为」以保留原始 PDF。"},
            {"Không thể thêm Bates Number", "无法添加 Bates 编号"},
            {"Không thể thêm Bookmark", "无法添加书签"},
            {"Không thể thêm Link", "无法添加链接"},
            {"Không thể Auto De-skew", "无法自动纠偏"},
            {"Sửa thông tin tài liệu", "编辑文档信息"},
            {"Chưa chọn file chứng thư.", "尚未选择证书文件。"},
            {"License Key được cấp và quản lý trên máy chủ. Liên hệ Trần Minh Khoa - 090 000 0000.", "License Key 由服务器发放和管理。请联系 Trần Minh Khoa - 090 000 0000。"},
            {"Gửi Mã máy cho tác giả Trần Minh Khoa - 090 000 0000 để nhận License Key.", "请将机器码发送给作者 Trần Minh Khoa - 090 000 0000 以获取 License Key。"},
            {"Máy in", "打印机"},
            {"Tên file:", "文件名："},
            {"Ctrl+O  Mở   •   Ctrl+S  Lưu   •   Ctrl+P  In", "Ctrl+O  打开   •   Ctrl+S  保存   •   Ctrl+P  打印"},
            {"TỆP", "文件"},
            {"ĐIỀU HƯỚNG", "导航"},
            {"HIỂN THỊ", "显示"},
            {"CHỈNH SỬA", "编辑"},
            {"TRANG", "页面"},
            {"SẮP XẾP", "排列"},
            {"INSERT", "插入"},
            {"XOAY / ĐỐI TƯỢNG", "旋转 / 对象"},
            {"PHÔNG CHỮ / SỬA VĂN BẢN", "字体 / 编辑文本"},
            {"MỞ", "打开"},
            {"Mở PDF", "打开 PDF"},
            {"Mở tài liệu PDF", "打开 PDF 文档"},
            {"Mở file", "打开文件"},
            {"LƯU", "保存"},
            {"LƯU+", "另存为"},
            {"Lưu thành", "另存为"},
            {"Gần đây", "最近"},
            {"Trang trước", "上一页"},
            {"Trang sau", "下一页"},
            {"Thu nhỏ", "缩小"},
            {"Phóng to", "放大"},
            {"Vừa rộng", "适合宽度"},
            {"Vừa trang", "适合页面"},
            {"Thêm chữ", "添加文本"},
            {"Thêm văn bản", "添加文本"},
            {"Chèn ảnh", "插入图片"},
            {"Hình ảnh", "图片"},
            {"Văn bản", "文本"},
            {"Trang trắng", "空白页"},
            {"Chèn trang trắng", "插入空白页"},
            {"Chèn PDF", "插入 PDF"},
            {"Xoay trái", "向左旋转"},
            {"Xoay phải", "向右旋转"},
            {"Xoay trái 90°", "向左旋转 90°"},
            {"Xoay phải 90°", "向右旋转 90°"},
            {"Nhân đôi", "复制"},
            {"Nhân bản", "复制"},
            {"Nhân bản trang", "复制页面"},
            {"Xóa", "删除"},
            {"Xóa trang", "删除页面"},
            {"Lên", "上移"},
            {"Xuống", "下移"},
            {"Stamp", "印章"},
            {"Shapes", "形状"},
            {"Drawing", "绘图"},
            {"Stamp từ hình ảnh...", "从图片创建印章..."},
            {"▭  Hình chữ nhật", "▭  矩形"},
            {"○  Hình elip", "○  椭圆"},
            {"／  Đường thẳng", "／  直线"},
            {"→  Mũi tên", "→  箭头"},
            {"Hình chữ nhật", "矩形"},
            {"Hình elip", "椭圆"},
            {"Đường thẳng", "直线"},
            {"Mũi tên", "箭头"},
            {"Sang Word", "转为 Word"},
            {"Sang Excel", "转为 Excel"},
            {"Sang PowerPoint", "转为 PowerPoint"},
            {"Sang hình ảnh", "转为图片"},
            {"Chuyển PDF sang Word", "PDF 转 Word"},
            {"Chuyển PDF sang Excel", "PDF 转 Excel"},
            {"Chuyển PDF sang PowerPoint", "PDF 转 PowerPoint"},
            {"Chuyển PDF sang hình ảnh", "PDF 转图片"},
            {"Sao chép", "复制"},
            {"Dán", "粘贴"},
            {"Thuộc tính...", "属性..."},
            {"Thuộc tính", "属性"},
            {"Đặt khổ giấy", "设置纸张大小"},
            {"Khổ giấy", "纸张大小"},
            {"Khổ hiện tại", "当前纸张大小"},
            {"Hiện tại", "当前"},
            {"Hướng giấy", "页面方向"},
            {"Dọc (Portrait)", "纵向 (Portrait)"},
            {"Ngang (Landscape)", "横向 (Landscape)"},
            {"Rộng (mm)", "宽度 (mm)"},
            {"Cao (mm)", "高度 (mm)"},
            {"Áp dụng", "应用"},
            {"Áp dụng các trang đang chọn", "应用到所选页面"},
            {"Áp dụng cho tất cả các trang", "应用到所有页面"},
            {"Hủy", "取消"},
            {"Đóng", "关闭"},
            {"Tiếp tục", "继续"},
            {"Tiếp tục...", "继续..."},
            {"Chọn...", "选择..."},
            {"In", "打印"},
            {"In trang...", "打印页面..."},
            {"THIẾT LẬP IN", "打印设置"},
            {"Thuộc tính máy in...", "打印机属性..."},
            {"Tất cả các trang", "所有页面"},
            {"Các trang đang chọn", "所选页面"},
            {"Trang hiện tại", "当前页面"},
            {"Từ trang", "从第"},
            {"đến", "到"},
            {"In ngang (Landscape)", "横向打印 (Landscape)"},
            {"◀  Trang trước", "◀  上一页"},
            {"Trang sau  ▶", "下一页  ▶"},
            {"Cắt trang...", "裁剪页面..."},
            {"Cắt trang", "裁剪页面"},
            {"Thu gọn nội dung trang...", "缩小页面内容..."},
            {"Trích xuất trang...", "提取页面..."},
            {"Nhận dạng OCR trang...", "OCR 识别页面..."},
            {"Xoay trang...", "旋转页面..."},
            {"Che nội dung trang", "遮盖页面内容"},
            {"Che nội dung theo phạm vi trang...", "按页码范围遮盖内容..."},
            {"Hình thu nhỏ", "缩略图"},
            {"Nhỏ", "小"},
            {"Vừa", "中"},
            {"Lớn", "大"},
            {"Sao chép ảnh trang", "复制页面图像"},
            {"Thêm ghi chú", "添加注释"},
            {"Thêm dấu trang", "添加书签"},
            {"Thuộc tính tài liệu...", "文档属性..."},
            {"Đậm", "粗体"},
            {"Nghiêng", "斜体"},
            {"Màu", "颜色"},
            {"Màu chữ", "文字颜色"},
            {"Cỡ chữ", "字号"},
            {"CĂN LỀ", "对齐"},
            {"Căn trái", "左对齐"},
            {"Căn giữa", "居中"},
            {"Căn phải", "右对齐"},
            {"Sửa nội dung", "编辑内容"},
            {"Kéo / đổi kích thước", "拖动 / 调整大小"},
            {"Màu viền", "边框颜色"},
            {"Màu nền", "填充颜色"},
            {"Không nền", "无填充"},
            {"MÀU SẮC", "颜色"},
            {"VIỀN / NÉT", "边框 / 线条"},
            {"KIỂU / KÍCH THƯỚC", "形状 / 尺寸"},
            {"Kiểu dáng", "形状"},
            {"Kích thước", "尺寸"},
            {"Khóa", "锁定"},
            {"Mở khóa", "解锁"},
            {"Xóa phông", "移除背景"},
            {"Không thể xóa phông ảnh.", "无法移除图片背景。"},
            {"Không tìm thấy file hình ảnh.", "找不到图片文件。"},
            {"Trên chữ", "文字上方"},
            {"Dưới chữ", "文字下方"},
            {"Độ mờ", "透明度"},
            {"Độ mờ %", "透明度 %"},
            {"Không bo góc", "无圆角"},
            {"────  Liền", "────  实线"},
            {"- - -  Đứt", "- - -  虚线"},
            {"·····  Chấm", "·····  点线"},
            {"-·-·-  Gạch chấm", "-·-·-  点划线"},
            {"Quản lý tài liệu PDF", "PDF 文档管理"},
            {"Làm việc với tài liệu PDF", "处理 PDF 文档"},
            {"Mở một hoặc nhiều tài liệu để xem, sắp xếp và quản lý trang.", "打开一个或多个文档以查看、排序和管理页面。"},
            {"FILE MỞ GẦN ĐÂY", "最近打开的文件"},
            {"Xóa danh sách", "清空列表"},
            {"Tên file", "文件名"},
            {"Thư mục", "文件夹"},
            {"Xóa mục", "删除项目"},
            {"Xóa tất cả", "全部删除"},
            {"Danh sách file gần đây", "最近文件列表"},
            {"Thông tin phần mềm - CALRILIO PDF Studio", "软件信息 - CALRILIO PDF Studio"},
            {"Phần mềm chỉnh sửa và quản lý tài liệu PDF", "PDF 编辑与管理软件"},
            {"Phiên bản:", "版本："},
            {"Nền tảng:", "平台："},
            {"Tác giả:", "作者："},
            {"Điện thoại:", "电话："},
            {"Bản quyền:", "许可证："},
            {"Mã máy:", "机器码："},
            {"Bản quyền", "许可证"},
            {"Kích hoạt", "激活"},
            {"KÍCH HOẠT BẢN QUYỀN CALRILIO PDF STUDIO", "激活 CALRILIO PDF STUDIO 许可证"},
            {"Sao chép mã máy", "复制机器码"},
            {"License Key:", "许可证密钥："},
            {"THÔNG TIN TÀI LIỆU PDF", "PDF 文档信息"},
            {"Tiêu đề", "标题"},
            {"Tác giả", "作者"},
            {"Chủ đề", "主题"},
            {"Từ khóa", "关键词"},
            {"Ứng dụng tạo", "创建程序"},
            {"Lưu thông tin", "保存信息"},
            {"Tệp:", "文件："},
            {"Đường dẫn:", "路径："},
            {"Số trang:", "页数："},
            {"Kích thước trang:", "页面大小："},
            {"Dung lượng:", "大小："},
            {"Tạo:", "创建："},
            {"Sửa:", "修改："},
            {"Bảo mật bằng mật khẩu", "密码保护"},
            {"Bảo vệ tài liệu PDF", "保护 PDF 文档"},
            {"Mật khẩu mở tài liệu:", "打开密码："},
            {"Nhập lại mật khẩu mở:", "再次输入打开密码："},
            {"Mật khẩu chủ sở hữu:", "所有者密码："},
            {"Nhập lại mật khẩu chủ sở hữu:", "再次输入所有者密码："},
            {"Mã hóa:", "加密："},
            {"Cho phép in", "允许打印"},
            {"Cho phép chỉnh sửa", "允许编辑"},
            {"Cho phép sao chép nội dung", "允许复制内容"},
            {"Cho phép ghi chú", "允许注释"},
            {"Cho phép điền biểu mẫu", "允许填写表单"},
            {"Cho phép chèn/xóa/sắp xếp trang", "允许插入/删除/排序页面"},
            {"Cho phép in chất lượng cao", "允许高质量打印"},
            {"Quyền người dùng:", "用户权限："},
            {"Áp dụng...", "应用..."},
            {"Bảo mật bằng chứng thư", "证书保护"},
            {"Ký tài liệu", "签署文档"},
            {"ĐỘ NHẠY CẢM", "敏感度"},
            {"Chứng thư (.pfx/.p12):", "证书 (.pfx/.p12)："},
            {"Mật khẩu chứng thư:", "证书密码："},
            {"Kiểm tra", "检查"},
            {"Lý do:", "原因："},
            {"Địa điểm:", "地点："},
            {"Liên hệ:", "联系："},
            {"Phân loại:", "分类："},
            {"Mô tả:", "说明："},
            {"Lưu thành...", "另存为..."},
            {"Thêm chứng thư...", "添加证书..."},
            {"Mở thư mục", "打开文件夹"},
            {"Xóa Watermark", "删除水印"},
            {"Quản lý Watermark", "管理水印"},
            {"Nội dung Watermark", "水印内容"},
            {"Góc xoay", "旋转角度"},
            {"Thêm", "添加"},
            {"Cập nhật", "更新"},
            {"Header & Footer - áp dụng cho mọi trang", "页眉和页脚 - 应用于所有页面"},
            {"Thêm số trang vào Footer", "在页脚添加页码"},
            {"Căn", "对齐"},
            {"Mép trên (mm)", "上边距 (mm)"},
            {"Mép dưới (mm)", "下边距 (mm)"},
            {"Thiết lập lề trang (mm)", "设置页面边距 (mm)"},
            {"Trái", "左"},
            {"Trên", "上"},
            {"Phải", "右"},
            {"Dưới", "下"},
            {"Giới thiệu", "关于"},
            {"Phiên bản", "版本"},
            {"Thông tin", "信息"},
            {"Quản lý", "管理"},
            {"Chứng thực", "认证"},
            {"Xong", "完成"},
            {"Rotate", "旋转"},
            {"Delete", "删除"},
            {"Crop", "裁剪"},
            {"Thu nội", "缩小内容"},
            {"Set Page", "设置页面"},
            {"Header &", "页眉页脚"},
            {"Dấu mờ", "水印"},
            {"Bates", "贝茨编号"},
            {"Bookmark", "书签"},
            {"Link", "链接"},
            {"Auto", "自动"},
            {"Màu nét", "线条颜色"},
            {"Độ dày", "线宽"},
            {"Kiểu nét", "线型"},
            {"Bo góc", "圆角"},
            {"Xóa ảnh", "删除图片"},
            {"THÔNG TIN TÀI LIỆU", "文档信息"},
            {"TÀI LIỆU BẢO MẬT", "安全文档"},
            {"ẢNH", "图片"},
            {"SẮP LỚP", "图层排列"},
            {"Insert Pages", "插入页面"},
            {"Từ PDF khác", "从其他 PDF"},
            {"Kéo góc/cạnh để thu nội dung", "拖动角点/边缘缩小内容"},
            {"Giữ tỷ lệ", "保持比例"},
            {"↕  Kéo để di chuyển vị trí văn bản", "↕  拖动以移动文本位置"},
            {"Custom", "自定义"},
            {"Lề / Crop", "边距 / 裁剪"},
            {"TRANG  •  Kéo để sắp xếp", "页面  •  拖动排序"},
            {"Dùng {page} = trang hiện tại, {pages} = tổng số trang", "使用 {page} = 当前页，{pages} = 总页数"},
            {"Quét / xóa Watermark có sẵn trong PDF...", "扫描 / 删除 PDF 中现有水印..."},
            {"Phát hiện / xóa Watermark có sẵn trong PDF", "检测 / 删除 PDF 中现有水印"},
            {"Xóa đã chọn", "删除所选"},
            {"Bates Number", "贝茨编号"},
            {"Tiền tố", "前缀"},
            {"Số bắt đầu", "起始编号"},
            {"Số chữ số", "位数"},
            {"Web Link", "网页链接"},
            {"Mở liên kết", "打开链接"},
            {"Chữ hiển thị", "显示文字"},
            {"Trạng thái: ĐÃ KÍCH HOẠT", "状态：已激活"},
            {"Trạng thái:", "状态："},
            {"Thoát", "退出"},
            {"Công khai", "公开"},
            {"Nội bộ", "内部"},
            {"Mật", "机密"},
            {"Tối mật", "绝密"},
            {"ĐÃ DUYỆT", "已批准"},
            {"TỪ CHỐI", "拒绝"},
            {"BẢN NHÁP", "草稿"},
            {"APPROVED", "已批准"},
            {"REJECTED", "已拒绝"},
            {"Lưu ý: mật khẩu chủ sở hữu dùng để thay đổi quyền bảo mật.", "注意：所有者密码用于更改安全权限。"},
            {"Chọn file chứng thư số có khóa riêng. Mật khẩu chỉ dùng trong lần ký này và không được lưu.", "请选择包含私钥的数字证书文件。密码仅用于本次签名且不会保存。"},
            {"Double-click văn bản để sửa nội dung", "双击文本以编辑内容"},
            {"Chưa có file nào trong danh sách gần đây.", "最近文件列表为空。"},
            {"File mở gần đây - CALRILIO PDF Studio", "最近文件 - CALRILIO PDF Studio"},
            {".NET Runtime:", ".NET 运行时："},
            {"Tài liệu đã được tải", "文档已加载"},
            {"Đã mở tài liệu.", "已打开文档。"},
            {"Đã lưu tài liệu.", "文档已保存。"},
            {"Đã lưu bản mới.", "新副本已保存。"},
            {"Đã chèn trang trắng.", "已插入空白页。"},
            {"Đã chèn PDF.", "已插入 PDF。"},
            {"In PDF", "打印 PDF"},
            {"Bản quyền - CALRILIO PDF Studio", "许可证 - CALRILIO PDF Studio"},
            {"Quản lý cấu hình bảo mật", "安全配置管理"},
            {"Bảo mật tài liệu bằng chứng thư số", "使用数字证书保护文档"},
            {"Ký tài liệu bằng chứng thư số", "使用数字证书签署文档"},
            {"Sẵn sàng", "就绪"},
            {"Có", "是"},
            {"Không", "否"},
            {"Pages", "页面"},
            {"Set Page Size", "设置纸张大小"},
            {"Extract", "提取"},
            {"Replace", "替换"},
            {"Split", "拆分"},
            {"Page Marks", "页面标记"},
            {"Header & Footer", "页眉和页脚"},
            {"Auto De-skew", "自动纠偏"},
            {"Hỗ trợ xem, chỉnh sửa văn bản, OCR PDF scan, chèn hình ảnh, Stamp, Shapes, Drawing, bảo mật và quản lý trang PDF.", "支持查看、编辑文本、扫描 PDF OCR、插入图片、印章、形状、绘图、安全保护和 PDF 页面管理。"},
            {"Document Properties", "文档属性"},
            {"Navigation", "导航"},
            {"Document", "文档"},
            {"Thu nội dung", "缩小内容"},
            {"Không thể chuyển PDF sang hình ảnh.", "无法将 PDF 转换为图片。"},
            {"Không thể bảo mật PDF bằng mật khẩu.", "无法使用密码保护 PDF。"},
            {"Không thể xử lý chứng thư số.", "无法处理数字证书。"},
            {"Không thể gắn nhãn độ nhạy cảm.", "无法设置敏感度标签。"},
            {"Không thể mở PDF.", "无法打开 PDF。"},
            {"Không thể lưu PDF.", "无法保存 PDF。"},
            {"Không thể lưu bản mới.", "无法保存新副本。"},
            {"Không thể chèn PDF.", "无法插入 PDF。"},
            {"Không thể thực hiện thao tác.", "无法执行操作。"},
            {"Không thể hoàn tác thao tác.", "无法撤销操作。"},
            {"Không thể thu gọn nội dung", "无法缩小内容"},
            {"OCR cho PDF scan", "扫描 PDF OCR"},
            {"Không tìm thấy dữ liệu OCR. Hãy tạo thư mục 'tessdata' cạnh DraviTec.exe và đặt các file vie.traineddata, eng.traineddata, chi_sim.traineddata, chi_tra.traineddata vào đó.", "未找到 OCR 数据。请在 DraviTec.exe 旁创建 'tessdata' 文件夹，并放入 vie.traineddata、eng.traineddata、chi_sim.traineddata、chi_tra.traineddata。"},
            {"Thư mục tessdata chưa có file *.traineddata.", "tessdata 文件夹中没有 *.traineddata 文件。"},
            {"Không nhận diện được văn bản trên trang này.", "无法识别此页面上的文本。"},
            {"Không thể nhận dạng trang scan.", "无法识别扫描页面。"},
            {"Không thể xoay trang", "无法旋转页面"},
            {"PDF phải còn ít nhất một trang.", "PDF 至少必须保留一页。"},
            {"Không thể xóa trang", "无法删除页面"},
            {"Không thể chèn ảnh", "无法插入图片"},
            {"Không thể đổi hướng trang", "无法更改页面方向"},
            {"Không thể đổi khổ trang", "无法更改页面大小"},
            {"Không thể cắt trang", "无法裁剪页面"},
            {"Không thể mở cửa sổ in", "无法打开打印窗口"},
            {"Không thể thay thế trang", "无法替换页面"},
            {"Tách PDF hoàn tất", "PDF 拆分完成"},
            {"Không thể tách PDF", "无法拆分 PDF"},
            {"Watermark", "水印"},
            {"Quét Watermark", "扫描水印"},
            {"Đã cập nhật Watermark. Nhấn Lưu/Lưu thành để ghi vào PDF.", "水印已更新。请点击保存/另存为写入 PDF。"},
            {"Đã xóa Watermark khỏi tài liệu đang chỉnh sửa.", "已从当前编辑文档中删除水印。"},
            {"Không tìm thấy file PDF đang mở.", "找不到当前打开的 PDF 文件。"},
            {"Không thể đọc thông tin tài liệu", "无法读取文档信息"},
            {"Không thể cập nhật thông tin tài liệu", "无法更新文档信息"},
            {"Đã sao chép đường dẫn file vào Clipboard.", "文件路径已复制到剪贴板。"},
            {"Không thể sao chép đường dẫn", "无法复制路径"},
            {"Không thể trích xuất trang", "无法提取页面"},
            {"Tên Bookmark:", "书签名称："},
            {"Chọn PDF thay thế", "选择替换 PDF"},
            {"Trích xuất trang", "提取页面"},
            {"File không còn tồn tại tại đường dẫn này.", "文件在此路径已不存在。"},
            {"Giới thiệu phần mềm", "软件介绍"},
            {"Bản quyền Kích hoạt", "许可证 激活"},
            {"Kiểm tra cập nhật", "检查更新"},
            {"Sao chép đường dẫn", "复制路径"},
            {"Quản lý cấu hình", "管理配置"},
            {"Số bản", "份数"},
            {"Phạm vi", "范围"},
            {"Giấy", "纸张"},
            {"  (không còn)", "  （已不存在）"}
        }

        ''' <summary>
        ''' Gives the Vietnamese text to show for English-labelled keys. T checks this table first
        ''' in Vietnamese mode, so "Rotate" shows as "Xoay". BuildReverseTranslations also uses it,
        ''' so the Chinese "旋转" maps back to "Xoay" rather than to "Rotate".
        ''' </summary>
        Private Shared ReadOnly _viOverrides As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Insert", "Chèn"},
            {"Insert Pages", "Chèn trang"},
            {"Pages", "Trang"},
            {"Rotate", "Xoay"},
            {"Delete", "Xóa"},
            {"Crop", "Cắt"},
            {"Set Page Size", "Đặt khổ giấy"},
            {"Extract", "Trích xuất"},
            {"Replace", "Thay thế"},
            {"Split", "Tách"},
            {"Page Marks", "Dấu trang"},
            {"Header & Footer", "Đầu trang & Chân trang"},
            {"Bates Number", "Đánh số Bates"},
            {"Bookmark", "Dấu trang"},
            {"Web Link", "Liên kết Web"},
            {"Auto De-skew", "Tự căn thẳng"},
            {"Custom", "Tùy chỉnh"},
            {"Navigation", "Điều hướng"},
            {"Document", "Tài liệu"},
            {"Link", "Liên kết"},
            {"Document Properties", "Thuộc tính tài liệu"},
            {"APPROVED", "ĐÃ DUYỆT"},
            {"REJECTED", "TỪ CHỐI"}
        }

        ''' <summary>
        ''' Holds the first Text seen for each control, tool strip item or column header, keyed by
        ''' the object itself. The table does not keep its keys alive, so disposed and unreachable
        ''' controls drop out without any explicit removal.
        ''' </summary>
        Private Shared ReadOnly _originalTexts As New Runtime.CompilerServices.ConditionalWeakTable(Of Object, OriginalTextHolder)()
        ''' <summary>
        ''' Shared fields initialize in declaration order, so this must stay below _translations and
        ''' _viOverrides, which BuildReverseTranslations reads. Above them, it would enumerate a
        ''' Nothing dictionary and the type initializer would fail.
        ''' </summary>
        Private Shared ReadOnly _reverseTranslations As Dictionary(Of String, String) = BuildReverseTranslations()
        ''' <summary>
        ''' Filled only through L, keyed by normalized text and holding the caller's unnormalized
        ''' strings. A later registration for the same key replaces the earlier value.
        ''' </summary>
        Private Shared ReadOnly _dynamicVietnameseToChinese As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _dynamicChineseToVietnamese As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Guards both dynamic dictionaries, since L and T may run on different threads. The static
        ''' tables are only read after initialization, so lookups on them take no lock.
        ''' </summary>
        Private Shared ReadOnly _dynamicTranslationLock As New Object()
        ''' <summary>
        ''' Initialized last, from the settings file, so the language is known before any lookup. A
        ''' missing or unreadable file yields Vietnamese.
        ''' </summary>
        Private Shared _currentLanguage As UiLanguage = LoadLanguage()

        ''' <summary>
        ''' ConditionalWeakTable only accepts reference-type values, so the original string is
        ''' wrapped in this small class.
        ''' </summary>
        Private NotInheritable Class OriginalTextHolder
            Public Sub New(value As String)
                Me.Value = value
            End Sub

            Public Property Value As String
        End Class

        ''' <summary>
        ''' Every member is Shared, and the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property CurrentLanguage As UiLanguage
            Get
                Return _currentLanguage
            End Get
        End Property

        ''' <summary>
        ''' Returns False without writing the file when the language is unchanged, and True after
        ''' switching and saving. Already displayed text is not retranslated here. Callers must run
        ''' Apply or ApplyAllOpenForms afterwards.
        ''' </summary>
        Public Shared Function SetLanguage(language As UiLanguage) As Boolean
            If _currentLanguage = language Then Return False
            _currentLanguage = language
            SaveLanguage(language)
            Return True
        End Function

        ''' <summary>
        ''' Lets callers supply both languages inline and picks one by the current language.
        ''' Registering the pair also makes T translate either string later, for example when Apply
        ''' meets a control whose Text was set from an L result.
        ''' </summary>
        Public Shared Function L(vietnamese As String, chinese As String) As String
            RegisterDynamicTranslation(vietnamese, chinese)
            Return If(_currentLanguage = UiLanguage.ChineseSimplified, chinese, vietnamese)
        End Function

        ''' <summary>
        ''' Null, empty or whitespace-only strings are ignored on either side, so a pair with a
        ''' blank half registers nothing.
        ''' </summary>
        Private Shared Sub RegisterDynamicTranslation(vietnamese As String, chinese As String)
            If String.IsNullOrWhiteSpace(vietnamese) OrElse String.IsNullOrWhiteSpace(chinese) Then Return
            Dim normalizedVietnamese = NormalizeLookup(vietnamese)
            Dim normalizedChinese = NormalizeLookup(chinese)
            If normalizedVietnamese.Length = 0 OrElse normalizedChinese.Length = 0 Then Return

            SyncLock _dynamicTranslationLock
                _dynamicVietnameseToChinese(normalizedVietnamese) = chinese
                _dynamicChineseToVietnamese(normalizedChinese) = vietnamese
            End SyncLock
        End Sub

        ''' <summary>
        ''' In Vietnamese mode the order is: override table, then dynamic Chinese-to-Vietnamese
        ''' pairs, then the reverse static table. For example, "打开" becomes "MỞ" and Vietnamese
        ''' input usually passes through unchanged. In Chinese mode, dynamic Vietnamese-to-Chinese
        ''' pairs win over the static table, so L can redefine a stock entry. When nothing matches,
        ''' the caller's original string is returned, not the normalized key. Null or whitespace
        ''' input is returned as is.
        ''' </summary>
        Public Shared Function T(text As String) As String
            If String.IsNullOrWhiteSpace(text) Then Return text

            Dim key = NormalizeLookup(text)
            ' The lookup key replaces line breaks with spaces, so a label split over two lines,
            ' such as "Trang" plus a new line plus "trước", still finds "Trang trước".
            If _currentLanguage = UiLanguage.Vietnamese Then
                Dim viText As String = Nothing
                If _viOverrides.TryGetValue(key, viText) Then Return viText
                SyncLock _dynamicTranslationLock
                    If _dynamicChineseToVietnamese.TryGetValue(key, viText) Then Return viText
                End SyncLock
                If _reverseTranslations.TryGetValue(key, viText) Then Return viText
                Return text
            End If

            Dim dynamicChinese As String = Nothing
            SyncLock _dynamicTranslationLock
                If _dynamicVietnameseToChinese.TryGetValue(key, dynamicChinese) Then Return dynamicChinese
            End SyncLock

            Dim translated As String = Nothing
            If _translations.TryGetValue(key, translated) Then Return translated

            If HasCjk(text) Then Return text
            Return text
        End Function

        Public Shared Function TStacked(text As String) As String
            Return T(text)
        End Function

        ''' <summary>
        ''' Only the exact Environment.NewLine sequence is replaced before trimming. A lone line
        ''' feed stays inside the key, and that key then matches no table entry written with a
        ''' space.
        ''' </summary>
        Private Shared Function NormalizeLookup(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Return text.Replace(Environment.NewLine, " ").Trim()
        End Function

        ''' <summary>
        ''' Checks each UTF-16 character against the range 3400 to 9FFF hexadecimal, which covers
        ''' CJK Unified Ideographs and Extension A. Ideographs stored as surrogate pairs, and
        ''' full-width punctuation such as "：", are not counted.
        ''' </summary>
        Private Shared Function HasCjk(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            For Each ch In text
                Dim code = Convert.ToInt32(ch)
                If code >= &H3400 AndAlso code <= &H9FFF Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Inverts _translations into Chinese-to-Vietnamese. When several keys share a Chinese
        ''' value, only the first enumerated key is kept. For example, "复制" comes from whichever of
        ''' "Nhân đôi", "Nhân bản" and "Sao chép" is enumerated first.
        ''' </summary>
        Private Shared Function BuildReverseTranslations() As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each item In _translations
                Dim viText = item.Key
                Dim mappedViText As String = Nothing
                ' Applies the override before inverting. "Rotate"→"旋转" is therefore stored as
                ' "旋转"→"Xoay", so English source labels come back in Vietnamese.
                If _viOverrides.TryGetValue(item.Key, mappedViText) Then viText = mappedViText
                If Not result.ContainsKey(item.Value) Then result.Add(item.Value, viText)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Creates the DraviTec folder under the roaming application data folder when it is
        ''' missing. Errors from this reach the caller, and both callers catch them.
        ''' </summary>
        Private Shared Function GetSettingsPath() As String
            Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraviTec")
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Return Path.Combine(folder, "ui_language.txt")
        End Function

        ''' <summary>
        ''' Trims and lower-cases the stored value, so "zh-CN" written by SaveLanguage reads back as
        ''' "zh-cn". Only "zh", "zh-cn", "cn" and "chinese" choose Chinese. Any other content, a
        ''' missing file, or an exception from the folder or file gives Vietnamese.
        ''' </summary>
        Private Shared Function LoadLanguage() As UiLanguage
            Try
                Dim path = GetSettingsPath()
                If Not File.Exists(path) Then Return UiLanguage.Vietnamese
                Dim value = File.ReadAllText(path).Trim().ToLowerInvariant()
                If value = "zh" OrElse value = "zh-cn" OrElse value = "cn" OrElse value = "chinese" Then
                    Return UiLanguage.ChineseSimplified
                End If
            Catch
            End Try
            Return UiLanguage.Vietnamese
        End Function

        ''' <summary>
        ''' Write errors are swallowed, so a failed save still leaves the in-memory language
        ''' switched. The previous choice then returns at the next start.
        ''' </summary>
        Private Shared Sub SaveLanguage(language As UiLanguage)
            Try
                Dim value = If(language = UiLanguage.ChineseSimplified, "zh-CN", "vi")
                File.WriteAllText(GetSettingsPath(), value)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns the text recorded on the first call for this object, or records currentText when
        ''' there is none. Once recorded, the stored value wins over any later change to Text. The
        ''' first call therefore fixes the source text, whether it comes from Apply or from Key. A
        ''' Nothing key is not recorded, and its current text is returned.
        ''' </summary>
        Private Shared Function GetOriginalText(key As Object, currentText As String) As String
            If key Is Nothing Then Return currentText
            Dim holder As OriginalTextHolder = Nothing
            If _originalTexts.TryGetValue(key, holder) Then Return holder.Value
            holder = New OriginalTextHolder(currentText)
            ' ConditionalWeakTable.Add throws if another thread recorded the same key in between.
            ' The catch then returns that thread's value, and the local holder is used only if
            ' nothing can be read back.
            Try
                _originalTexts.Add(key, holder)
            Catch
                Dim existing As OriginalTextHolder = Nothing
                If _originalTexts.TryGetValue(key, existing) Then Return existing.Value
            End Try
            Return currentText
        End Function

        ''' <summary>
        ''' Recurses depth-first through the control tree, translating each control's own Text, then
        ''' its tool strip items, context menu and list view column headers, then its child
        ''' controls. Because originals are remembered, calling Apply repeatedly or after a language
        ''' switch translates from the first text seen. For example, "Mở" becomes "打开" and then "Mở"
        ''' again, without relying on the reverse table.
        ''' </summary>
        Public Shared Sub Apply(root As Control)
            If root Is Nothing Then Return

            ' Text in text boxes, combo boxes, list boxes and numeric up-downs is user data or a
            ' value, not a label, so it is never recorded or replaced. Their children and context
            ' menus are still visited.
            If TypeOf root IsNot TextBoxBase AndAlso TypeOf root IsNot ComboBox AndAlso
               TypeOf root IsNot ListBox AndAlso TypeOf root IsNot NumericUpDown Then
                Dim originalText = GetOriginalText(root, root.Text)
                root.Text = T(originalText)
            End If

            Dim toolStrip = TryCast(root, ToolStrip)
            If toolStrip IsNot Nothing Then ApplyItems(toolStrip.Items)
            ' The argument is typed ContextMenuStrip, so overload resolution picks the
            ' ContextMenuStrip overload, which translates the menu's items.
            If root.ContextMenuStrip IsNot Nothing Then Apply(root.ContextMenuStrip)

            ' Column headers are components, not child controls, so the recursion below would
            ' never reach them.
            Dim listView = TryCast(root, ListView)
            If listView IsNot Nothing Then
                For Each column As ColumnHeader In listView.Columns
                    Dim originalText = GetOriginalText(column, column.Text)
                    column.Text = T(originalText)
                Next
            End If

            For Each child As Control In root.Controls
                Apply(child)
            Next
        End Sub

        ''' <summary>
        ''' Only the items are translated. The strip's own Text is left alone.
        ''' </summary>
        Public Shared Sub Apply(menu As ContextMenuStrip)
            If menu Is Nothing Then Return
            ApplyItems(menu.Items)
        End Sub

        ''' <summary>
        ''' Recurses only into ToolStripMenuItem drop-downs that have children. Items of other kinds
        ''' have only their own Text translated.
        ''' </summary>
        Public Shared Sub ApplyItems(items As ToolStripItemCollection)
            If items Is Nothing Then Return
            For Each item As ToolStripItem In items
                If item Is Nothing Then Continue For
                ' Hosted text and combo boxes keep their Text, as the boxes themselves do in Apply.
                If TypeOf item IsNot ToolStripTextBox AndAlso TypeOf item IsNot ToolStripComboBox Then
                    Dim originalText = GetOriginalText(item, item.Text)
                    item.Text = T(originalText)
                End If
                Dim menuItem = TryCast(item, ToolStripMenuItem)
                If menuItem IsNot Nothing AndAlso menuItem.DropDownItems.Count > 0 Then
                    ApplyItems(menuItem.DropDownItems)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Applies to every form in Application.OpenForms. Forms opened later need their own Apply
        ''' call.
        ''' </summary>
        Public Shared Sub ApplyAllOpenForms()
            For Each form As Form In Application.OpenForms
                Apply(form)
            Next
        End Sub

        ''' <summary>
        ''' Gives a language-independent identity for an item. A non-Nothing Tag wins, converted to
        ''' a string. Otherwise the remembered original text is used, so an item shown as "打开" still
        ''' yields "MỞ" if that was its first text. Calling this before Apply records the item's
        ''' current Text as its original.
        ''' </summary>
        Public Shared Function Key(item As ToolStripItem) As String
            If item Is Nothing Then Return String.Empty
            If item.Tag IsNot Nothing Then Return Convert.ToString(item.Tag)
            Return GetOriginalText(item, item.Text)
        End Function
    End Class
End Namespace
